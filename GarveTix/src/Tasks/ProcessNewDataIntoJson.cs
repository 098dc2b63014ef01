/*
 * Fetches records changed since a saved watermark from the integration server and writes each
 * record to its own .json file in the export folder. Execute reads the watermark from
 * FileLastImported.txt, sends it as the startdate of a POST to /api/getdata, parses the reply's
 * jsonData as an array and exports each element. It then moves the watermark to the last element's
 * "modified" value. Every failure is logged and not thrown, so a failed run leaves the watermark
 * unchanged and the next run asks again from the same moment.
 */
using System;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Tasks.Base;

namespace GarveTix.Tasks
{
    public class ProcessNewDataIntoJson
        : TaskBase
    {

        private readonly string integrationServer = ConfigurationManager.AppSettings["IntegrationServer"];
        private readonly string username = ConfigurationManager.AppSettings["Username"];
        private readonly string password = ConfigurationManager.AppSettings["Password"];
        private readonly string company = ConfigurationManager.AppSettings["Company"];
        private readonly string featClass = ConfigurationManager.AppSettings["FeatClass"];

        private readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];
        /// <summary>
        /// Paths are built by plain concatenation, as in exportFolder + "FileLastImported.txt", so
        /// this setting must end with a directory separator or the files land beside the folder
        /// with its name as a prefix.
        /// </summary>
        private readonly string exportFolder = ConfigurationManager.AppSettings["JSONExportFolder"];


        /// <summary>
        /// The task name and description go to TaskBase; trigger.ToString() is logged, so a null
        /// trigger throws here.
        /// </summary>
        public ProcessNewDataIntoJson(Trigger trigger, FileInfo logFile)
            : base("Process New Data", "Performs the processing of new data.", trigger, logFile)
        {
            this.Log.Info("Performs the processing of new data.");
            this.Log.Debug(string.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }

        public override void Execute()
        {
            this.Log.Info("Started the processing of new data.");

            Stopwatch taskExecutionTime = new Stopwatch();
            taskExecutionTime.Start();

            try
            {


                //Reading the last saved date of when we got new data
                DateTime lastImported = new DateTime();
                Directory.CreateDirectory(exportFolder);

                // On the first run the file is created holding DateTime.MinValue, so the request
                // asks for everything. The saved text uses the culture's abbreviated month name
                // and is read back with DateTime.Parse under the current culture, so writing and
                // reading must share a culture.
                if (File.Exists(exportFolder + "FileLastImported.txt"))
                    lastImported = DateTime.Parse(File.ReadAllText(exportFolder + "FileLastImported.txt"));
                else
                    File.AppendAllText(exportFolder + "FileLastImported.txt", lastImported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));


                //Building the url to fetch data from the GeoEvent server
                string parameters = string.Format("/api/getdata?username={0}&password={1}&company={2}&featclass={3}&startdate={4}", this.username, Uri.EscapeDataString(this.password), this.company, this.featClass, lastImported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));

                //Connecting to the GeoEvent server
                string completeURL = this.integrationServer + parameters;


                // Only the endpoint is logged, not completeURL, whose query string carries the
                // credentials.
                this.Log.Info("Attempting to connect to: " + this.integrationServer + "/api/getdata");

                WebRequest request = HttpWebRequest.Create(completeURL);
                request.Method = "POST";
                request.ContentLength = 0;

                // GetResponse throws a WebException for an error status, which ends the run in the
                // catch below with nothing exported.
                WebResponse response = request.GetResponse();

                //Reading the response of the geo event server
                using (StreamReader sr = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                {
                    string responseResult = sr.ReadToEnd();

                    if (responseResult != "")
                    {
                        JObject responseResultJObject = (JObject)JsonConvert.DeserializeObject(responseResult);

                        // The reply must be an object with a jsonData property. A string value
                        // gives its raw text and an array gives its JSON text, so either form
                        // parses as the array below.
                        string jsonData = responseResultJObject["jsonData"].ToString();


                        if (jsonData != "")
                        {
                            Directory.CreateDirectory(exportFolder);

                            //Deserializing the feature layer gotten from the geo event server
                            JArray jsonResult = (JArray)JsonConvert.DeserializeObject(jsonData);

                            //Export every result individually
                            foreach (JToken row in jsonResult)
                            {

                                //Guid of the results
                                this.Log.Info("Processing foid " + row["foid"]?.ToString() + " into JSON");

                                //Creating a unique id to be attached to the file export
                                string guid = Guid.NewGuid().ToString().Substring(1, 6);
                                // The name is the local time to the millisecond plus characters
                                // two to seven of a new GUID, such as "<ddMMyyyyHHmmssfff> -
                                // 3f2a9c.json".
                                string filePath = exportFolder + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + " - " + guid + ".json";

                                File.AppendAllText(filePath, JsonConvert.SerializeObject(row));

                            }


                            // The new watermark is the "modified" value of the last element, which
                            // assumes the server returns records in ascending order. If the array
                            // is empty, the watermark is left unchanged.
                            if (jsonResult.Count > 0)
                            {
                                // If this conversion throws, all rows are already written but the
                                // watermark stays put, so the next run exports them again.
                                DateTime newLastImported = jsonResult.LastOrDefault()["modified"].Value<DateTime>();
                                File.WriteAllText(exportFolder + "FileLastImported.txt", newLastImported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The exception is not rethrown, so the caller of Execute never sees it.
                Log.Error("Error " + ex);
            }
            finally
            {
                taskExecutionTime.Stop();

                this.Log.Info("Completed the process in " + taskExecutionTime.Elapsed);
            }
            this.Log.Info("Finished the processing of new data.");
        }
    }
}
