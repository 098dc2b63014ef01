/*
 * Marks rows deleted by company and job name in each of three asset tables, first in the Postgres
 * kglobal schema and then in CARTO, and reports true whatever those calls return.
 */
using System.Collections.Generic;
using Carto;
using Postgres;


namespace Reflection.Commands
{
    public class SetIsDeletedByJobName
    {

        public static bool Execute(Dictionary<string,string> parameters)
        {
            string company = parameters["Company"];
            string jobName = parameters["JobName"];

            string[] tables = { "tblasset", "tblasset_line", "tblasset_area" };

            foreach (string table in tables)
            {

                PostgresHandler pgh = new PostgresHandler();
                pgh.SetIsDeletedByJobName("kglobal", table, company, jobName);

                CartoHandler ch = new CartoHandler();
                ch.SetIsDeletedByJobname(table, company, jobName);
            }

            return true;
        }
    }

}
