using System;
using System.Collections.Generic;
using System.Data;
using Reflection.Models;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using System.Web;

using Postgres;
using Carto;

namespace Reflection.Commands
{
    public class AssignDayShifts
    {
        public static bool Execute(Dictionary<string, string> parameters)
        {
            bool retval = false;
            string[] Tables = new[] { "tblasset", "tblasset_line", "tblasset_area" };

            try
            {
                // Throws KeyNotFoundException if Company is absent from parameters.
                string company = parameters["Company"];

                PostgresHandler GDC = new PostgresHandler();
                DataTable DayShiftPolys = GDC.GetDayShifts(company);
                if (DayShiftPolys != null && DayShiftPolys.Rows.Count > 0)
                {
                    foreach (DataRow DayShift in DayShiftPolys.Rows)
                    {
                        string shiftnum = DayShift["ShiftNum"].ToString();
                        string polygon = DayShift["polygon"].ToString();

                        foreach (string Table in Tables)
                        {
                        }
                    }
                }
                else
                {
                    // Returns true only when no day-shift rows come back. When rows exist, the
                    // result stays false.
                    retval = true;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return retval;
        }
    }
}
