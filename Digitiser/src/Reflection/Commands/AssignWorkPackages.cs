/*
 * For one company and project, asks the Postgres and Carto handlers to set worksid on rows inside
 * each work-package polygon, then gives cables the works ID of the cabinet at their
 * to_endpoint_id. In the polygon pass, Postgres is updated directly, while the Carto strings for
 * each table are gathered and written as an ExecuteSQL command in a JSON file in the SQL executer
 * queue folder. The cable pass updates both Postgres and Carto directly. True is returned only
 * once both passes finish; any exception is rethrown.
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
//	This command will assign tblasset, tblasset_line, tblasset_area
    public class AssignWorkPackages
    {
        public static bool Execute(Dictionary<string, string> parameters)
        {
            bool retval = false;
            // Each work package is applied to all three tables; only tblasset_line also gets the
            // Middle variant, in both Postgres and Carto.
            string[] Tables = new[] { "tblasset", "tblasset_line", "tblasset_area" };

            try
            {
                // The dictionary indexer throws KeyNotFoundException if Company or Project is
                // missing.
                string company = parameters["Company"];
                string project = parameters["Project"];

                CartoHandler hCarto = new CartoHandler();

                PostgresHandler postgres = new PostgresHandler();
                DataTable WorkPackagePolys = postgres.GetWorkPackagesByProject(company, project);
                // A null or empty result skips straight to the cable pass, which still runs.
                if (WorkPackagePolys != null && WorkPackagePolys.Rows.Count > 0)
                {
                    foreach (DataRow WorkPackage in WorkPackagePolys.Rows)
                    {
                        string worksid = WorkPackage["WorksID"].ToString();
                        string polygon = WorkPackage["polygon"].ToString();

                        foreach (string Table in Tables)
                        {
                            // A fresh list per table means each queue file holds only that table's
                            // Carto strings: one or two entries, two only for tblasset_line.
                            List<string> SQLCarto = new List<string>();
                            bool Assigned = postgres.AddAttributeInsidePolygon(Table, company, polygon, "worksid", worksid);
							
                            bool AssignedMiddles = true;
                            if(Table == "tblasset_line")
                                AssignedMiddles = postgres.AddAttributeMiddleInsidePolygon(Table, company, polygon, "worksid", worksid);

                            //  Update the Carto Version
                            string CartoAssigned = hCarto.AddAttributeInsidePolygon(Table, company, polygon, "worksid", worksid);
                            SQLCarto.Add(CartoAssigned);

                            if (Table == "tblasset_line")
                            {
                                string CartoAssignedS = hCarto.AddAttributeMiddleInsidePolygon(Table, company, polygon, "worksid", worksid);
                                SQLCarto.Add(CartoAssignedS);
                            }

                            //  WRITE TO FILE
                            string path = SQLExecuter.Models.QueueLocations.SQLExecuterQueue;

                            // Creates the queue folder if it is absent and does nothing otherwise,
                            // so calling it on every iteration is harmless.
                            Directory.CreateDirectory(path);

                            // The file name is built from the works ID with an sql extension,
                            // although the content written is JSON.
                            string filename = StringExtension.GetUniqueFilename(path, "AssignWorkPackages-" + worksid, "sql");
                            ReflectionCommand CommandFile = new ReflectionCommand();
                            CommandFile.Command = "ExecuteSQL";

                            JObject jParam = new JObject();
                            // PostgresSQL is left empty because Postgres was already updated
                            // directly above; the queued command carries only the Carto strings.
                            jParam.Add(new JProperty("PostgresSQL", ""));
                            jParam.Add(new JProperty("CartoSQL", SQLCarto));

                            // The executer's parameters are a JArray wrapping the single object.
                            CommandFile.Parameters = new JArray(jParam);
                            // AppendAllText creates the file if it does not exist.
                            File.AppendAllText(filename, JsonConvert.SerializeObject(CommandFile));
                        }
                    }
                }

                //  Assign cables based on where they end
                DataTable GLCables = postgres.GetGLCables(company, project);
                if(GLCables != null && GLCables.Rows.Count > 0)
                {
                    foreach (DataRow GLCable in GLCables.Rows)
                    {
                        string foid = GLCable["foid"].ToString();
                        string toEpId = GLCable["to_endpoint_id"].ToString();

                        //  Get Works ID of cabinet
                        string CabinetWorksId = postgres.GetCabinetWorksId(company, toEpId);
                        // An empty works ID from the cabinet lookup leaves the cable untouched in
                        // both stores.
                        if (CabinetWorksId != "")
                        {
                            //  Assign the cable to the works id
                            bool AssignedWorkId = postgres.UpdateCableWorksId(company, foid, CabinetWorksId);

                            // Update Carto
                            bool CartoWorkIdUpdated = hCarto.UpdateCableWorksId(company, foid, CabinetWorksId);
                        }
                    }
                }
                // Reached only when neither pass threw.
                retval = true;
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return retval;
        }
    }
}
