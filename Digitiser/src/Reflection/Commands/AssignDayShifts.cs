/*
 * Reads a company's day-shift polygons from PostgreSQL and stamps each shift number onto the
 * assets in three tables that fall inside that polygon. Line assets are also stamped by their
 * middle point. Each table pass updates PostgreSQL directly, then queues a JSON ExecuteSQL command
 * holding the matching CARTO statements. Any exception is rethrown.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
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
            // This order sets the order of queue files written for each shift.
            string[] Tables = new[] { "tblasset", "tblasset_line", "tblasset_area" };

            try
            {
                // Throws KeyNotFoundException if Company is absent from parameters.
                string company = parameters["Company"];

                PostgresHandler postgres = new PostgresHandler();
                CartoHandler hCarto = new CartoHandler();
                DataTable DayShiftPolys = postgres.GetDayShifts(company);
                // A null or empty result skips all work and still returns true.
                if (DayShiftPolys != null && DayShiftPolys.Rows.Count > 0)
                {
                    foreach (DataRow DayShift in DayShiftPolys.Rows)
                    {
                        string shiftnum = DayShift["ShiftNum"].ToString();
                        string polygon = DayShift["polygon"].ToString();

                        foreach (string Table in Tables)
                        {
                            // As AssignWorkPackages: stamped here in PostgreSQL, and the CARTO twin
                            // of the SQL goes as an ExecuteSQL command to the SQL executer queue.
                            bool Assigned = postgres.AddAttributeInsidePolygon(Table, company, polygon, "shiftnum", shiftnum);
                            List<string> SQLCarto = new List<string> { hCarto.AddAttributeInsidePolygon(Table, company, polygon, "shiftnum", shiftnum) };
                            // Only the line table gets a second, middle-point statement, so its
                            // file carries two CARTO statements and the others carry one.
                            if (Table == "tblasset_line")
                            {
                                bool AssignedMiddles = postgres.AddAttributeMiddleInsidePolygon(Table, company, polygon, "shiftnum", shiftnum);
                                SQLCarto.Add(hCarto.AddAttributeMiddleInsidePolygon(Table, company, polygon, "shiftnum", shiftnum));
                            }

                            string path = SQLExecuter.Models.QueueLocations.SQLExecuterQueue;
                            // CreateDirectory does nothing when the folder already exists, so
                            // calling it on every pass is harmless.
                            Directory.CreateDirectory(path);
                            ReflectionCommand CommandFile = new ReflectionCommand();
                            CommandFile.Command = "ExecuteSQL";
                            // PostgresSQL is left empty because the PostgreSQL update has already
                            // run above.
                            CommandFile.Parameters = new JArray(new JObject(new JProperty("PostgresSQL", ""), new JProperty("CartoSQL", SQLCarto)));
                            // All three passes for one shift use the same prefix, for example
                            // "AssignDayShifts-3" for shift 3.
                            File.AppendAllText(StringExtension.GetUniqueFilename(path, "AssignDayShifts-" + shiftnum, "sql"), JsonConvert.SerializeObject(CommandFile));
                        }
                    }
                }
                retval = true;
            }
            catch (Exception ex)
            {
                // Rethrowing with throw ex resets the stack trace to start here.
                throw ex;
            }

            return retval;
        }
    }
}
