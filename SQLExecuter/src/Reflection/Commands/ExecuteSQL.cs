using Carto;
using Carto.Models;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;


namespace Reflection.Commands
{
    public class ExecuteSQL
    {
        public static bool Execute(Dictionary<string, string> parameters)
        {
            // PostgresSQL must be present and valid JSON even though the array is never run.
            string[] pgSQL = JsonConvert.DeserializeObject<string[]>(parameters["PostgresSQL"]);
            string[] sql = JsonConvert.DeserializeObject<string[]>(parameters["CartoSQL"]);
            CartoHandler ch = new CartoHandler();
           
            foreach (string s in sql)
            {
                // Statements under 1600 characters go as a direct request; longer ones run as a
                // batch job and are waited on; a job that fails or does not finish is an error.
                if (s.Length < 1600)
                {
                    ch.ExecuteWebRequest(s);
                }
                else
                {
                    CartoJobResponse response = ch.CreateCartoJob(new[] { s });
                    bool success = ch.CartoWaitForJob(response, 10);
                    if (!success)
                    {
                        throw new Exception("CARTO batch job " + response.job_id + " did not finish");
                    }
                }
            }
            // Reports success; an exception marks the file as failed.
            return true;
        }
    }
}
