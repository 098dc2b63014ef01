/*
 * A static command with a single Execute entry point taking Company and Donkey; it holds the three
 * asset table names, returns a flag that starts as false, and rethrows any caught exception.
 */
using Carto;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Reflection.Models;
using System;
using System.Web;
using System.Data.SqlClient;


namespace Digitiser.Commands
{
    public class Template
    {
        public static bool Execute(string Company, string Donkey)
        {
            bool retval = false;
            string[] Tables = new[] { "tblasset", "tblasset_line", "tblasset_area" };

            try
            {
                
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return retval;
        }
    }
}
