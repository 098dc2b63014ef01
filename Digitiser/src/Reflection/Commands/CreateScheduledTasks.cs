/*
 * For each work package of a company, builds one CSV line and appends it to that company's
 * K-ScheduledTasks.csv under the KPortalDataPath app setting, unless the file already contains it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using Reflection.Models;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using System.Web;

using Postgres;
using Carto;

namespace Reflection.Commands
{
    public class CreateScheduledTasks
    {
        public static bool Execute(Dictionary<string, string> parameters)
        {
            bool retval = false;

            try
            {
                string company = parameters["Company"];

                PostgresHandler postgres = new PostgresHandler();

                DataTable WorkPackages = postgres.GetWorkPackages(company);
                if (WorkPackages != null && WorkPackages.Rows.Count > 0)
                {
                    foreach (DataRow WorkPackage in WorkPackages.Rows)
                    {
                        string jobname = WorkPackage["jobname"].ToString();
                        string worksId = WorkPackage["worksId"].ToString();
                        string polygon = WorkPackage["polygon"].ToString();

                        // With jobname "J1" and worksId "W7" this gives
                        // "Civils,J1-W7,J1,jobname|PM-J1/PM-%,WorksID:W7".
                        string newEntry = string.Format("Civils,{0}-{1},{0},jobname|PM-{0}/PM-%,WorksID:{1}", jobname, worksId);
                        
                        // The path is the setting followed by \company\K-ScheduledTasks.csv; the
                        // file must already exist, or ReadAllText throws FileNotFoundException.
                        string ScheduledTasksForAssetCollectionPath = String.Format(System.Configuration.ConfigurationManager.AppSettings["KPortalDataPath"] + @"\{0}\K-ScheduledTasks.csv", company);
                        // Re-read on every iteration so lines appended earlier in this loop count
                        // as present, which stops duplicate work packages adding twice.
                        string ScheduledTasksForAssetCollection = File.ReadAllText(ScheduledTasksForAssetCollectionPath);
                        // A substring test, so the entry also counts as present when it appears
                        // inside a longer line.
                        if (!ScheduledTasksForAssetCollection.Contains(newEntry))
                        {
                            // The CRLF goes before the entry, which assumes the file does not
                            // already end with a line break.
                            File.AppendAllText(ScheduledTasksForAssetCollectionPath, "\r\n" + newEntry);
                        }
                    }
                }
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
