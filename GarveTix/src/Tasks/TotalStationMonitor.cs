/*
 * Runs SQL query files against the integration database and turns each result into a .jfl text
 * file that is saved locally and uploaded to the integration server. Execute reads the
 * comma-separated TotalStationQuery setting and loads each named file from the Queries folder
 * under the current directory. It hands the SQL to SQLServerHandler, which returns the rows as a
 * JSON string. CreateHeader writes one record per file and CreateAsset one per row; the joined
 * text is written to JFLExportFolder and posted base64-encoded to /tracker/uploadjflfile. A single
 * try wraps the whole loop, so a failure in any query stops the ones after it.
 */
using System;
using System.Configuration;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using DAL;
using Tasks.Base;

namespace GarveTix.Tasks
{
    public class TotalStationMonitor : TaskBase
    {
        private readonly string integrationServer = ConfigurationManager.AppSettings["IntegrationServer"];
        private readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];

        public TotalStationMonitor(Trigger trigger, FileInfo logFile)
            : base("TotalStation Monitoring", "Performs TotalStation monitoring.", trigger, logFile)
        {
            this.Log.Info("Performs the TotalStation monitoring.");
            this.Log.Debug(string.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }

        public override void Execute()
        {
            this.Log.Info("Started TotalStation monitoring");

            Stopwatch taskExecutionTime = new Stopwatch();
            taskExecutionTime.Start();

            try
            {
                string queries = System.Configuration.ConfigurationManager.AppSettings["TotalStationQuery"];
                // Split keeps spaces, so "a.sql, b.sql" looks for a file named " b.sql".
                string[] queriesArray = queries.Split(',');
                
                foreach (var q in queriesArray)
                {


                    Log.Info("Reading query file " + q);

                    //Read the query from the query file
                    String query = File.ReadAllText(Directory.GetCurrentDirectory() + @"\Queries\" + q);
                    Log.Info("Query to use " + query);
                    Log.Info("Finished reading query file");

                    //Querying the database for the data
                    Log.Info("Querying database");

                    //Creating the SQL Server handler
                    SQLServerHandler sqlHandler = new SQLServerHandler();

                    // The builder only pulls the server and database names for the log line; it
                    // throws if the setting is not a valid connection string.
                    SqlConnectionStringBuilder connectionBuilder = new SqlConnectionStringBuilder(intergrationDatabase);
                    Log.Info("Connection to use: server " + connectionBuilder.DataSource + ", database " + connectionBuilder.InitialCatalog);

                    // The IntergrationDatabase setting is used directly as the connection string.
                    // The line above logs its server and database, not its credentials.
                    sqlHandler.ConnectionString = intergrationDatabase;
                    String jsonResult = sqlHandler.ExecuteSQLReturnJson(query);

                    Log.Info("data retrieved " + jsonResult);

                    Log.Info("Finished querying database");

                    //Check if data was retrieved
                    if (jsonResult != null && jsonResult != "")
                    {
                        //Convert the result json from a string to a json type
                        dynamic jsonData = JsonConvert.DeserializeObject(jsonResult);

                        //Fetching the company of the geoevent server
                        string company = ConfigurationManager.AppSettings["Company"];

                        Log.Info("Creating jfl in memory");

                        //Creating the header of the json
                        Log.Info("Creating jfl header");
                        // The header is made once per query file, so each result set gets its own
                        // .jfl file.
                        string mem_table = CreateHeader(company);
                        Log.Info("Finished creating jfl header");

                        //Creating the assets of the json
                        Log.Info("Creating jfl assets");

                        // Each element is taken as a row holding the columns CreateAsset reads.
                        // Every record ends in "},\r\n", so the text is a run of comma-terminated
                        // records with unquoted keys, not one JSON document.
                        foreach (JToken row in jsonData)
                        {
                            mem_table += CreateAsset(row);
                        }
                        Log.Info("Finished creating jfl assets");

                        Log.Info("Finished creating jfl in memory");


                        //Writing the jfl to a file
                        Log.Info("Creating jfl file");
                        string exportFolder = ConfigurationManager.AppSettings["JFLExportFolder"];

                        string guid = Guid.NewGuid().ToString().Substring(1, 6);
                        string fileName = "TotalStation Monitor - " + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + "-" + guid + ".jfl";

                        Directory.CreateDirectory(exportFolder);
                        // JFLExportFolder is joined to the name without a separator, so it must
                        // end with one.
                        File.WriteAllText(exportFolder + fileName, mem_table);

                        Log.Info("Finished Creating jfl file");


                        //Uploading json results to the GeoEvent server
                        Log.Info("Uploading jfl file");

                        // The uploaded copy holds the same UTF-8 text as the local file.
                        var fileBytes = Encoding.UTF8.GetBytes(mem_table);

                        // UploadValues sends the pairs as a form-encoded POST: "filename" holds
                        // the local name and "file" the base64 text.
                        WebClient client = new WebClient();

                        var data = new System.Collections.Specialized.NameValueCollection();

                        data.Add("filename", fileName);
                        data.Add("file", Convert.ToBase64String(fileBytes));

                        string url = integrationServer + "/tracker/uploadjflfile";
                        // The server's reply is discarded; only an exception marks a failed
                        // upload, and the local file is already written by then.
                        client.UploadValues(url, data);


                        Log.Info("Finished uploading jfl file");
                    }
                    else
                    {
                        Log.Info("No data found");
                    }

                }
            }
            catch (Exception ex)
            {
                Log.Error("Error " + ex);
            }
            finally
            {
                taskExecutionTime.Stop();

                this.Log.Info("Completed the process in " + taskExecutionTime.Elapsed);

            }

            this.Log.Info("Finished TotalStation monitoring");
        }


        /*
         * The code below is used to create the jfl structure
         */

        private string CreateHeader(string company)
        {

            // DateCreated is the local date as dd/MMM/yyyy and TimeCreated the local time as
            // HH:mm:ss, both with the current culture's month names.
            string elem = "{" + string.Format("Company:\"{0}\", Name:\"TotalStationReading\",User:\"TotalStationReader\",DateCreated:\"{1}\",TimeCreated:\"{2}\"", company, DateTime.Now.ToString("dd/MMM/yyyy"), DateTime.Now.ToString("HH:mm:ss")) + "},\r\n";

            return elem;
        }

        /// <summary>
        /// _FOID joins site name, station id, station name and today's date with dashes, so one
        /// station on one day always gets the same id. _GEOM lists Y before X: X 10, Y 20, Z 5
        /// gives POINT(20 10 5). kcapdate and _EDITTED are both the run time, and MinLogTime and
        /// MaxLogTime must cast to DateTime or the cast throws.
        /// </summary>
        private string CreateAsset(JToken row)
        {
            try
            {
                // Write the foid.
                string elem = "{" + string.Format("_CLASS:\"TotalStationReading\",_FOID:\"{0}\", _STYLE:\"Green,4,0\", _GEOM:\"POINT({11} {10} {12})\", kcapdate:\"{1}\", _EDITTED: \"{2}\", StationID:\"{3}\", m_SiteName:\"{4}\", m_StationId:\"{5}\", m_StationName:\"{6}\", dH:\"{7}\",dN:\"{8}\", dE:\"{9}\", X:\"{10}\", Y:\"{11}\", Z:\"{12}\", MinLogTime:\"{13}\", MaxLogTime:\"{14}\"", string.Format("{0}-{1}-{2}-{3}", row["m_SiteName"], row["m_StationId"], row["m_StationName"], DateTime.Now.ToString("yyyyMMdd")), DateTime.Now.ToString("dd/MMM/yyyy HH:mm:ss"), DateTime.Now.ToString("dd/MMM/yyyy HH:mm:ss"), row["StationID"], row["m_SiteName"], row["m_StationId"], row["m_StationName"], row["dH"], row["dN"], row["dE"], row["X"], row["Y"], row["Z"], ((DateTime)row["MinLogTime"]).ToString("dd/MMM/yyyy HH:mm:ss"), ((DateTime)row["MaxLogTime"]).ToString("dd/MMM/yyyy HH:mm:ss")) + "},\r\n";

                return elem;
            }
            catch (Exception ex)
            {
                // The error goes on to Execute, whose catch also stops the remaining queries.
                throw ex;
            }
        }

    }
}
