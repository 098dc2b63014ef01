using Tasks.Base;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using Newtonsoft.Json.Linq;
using System.Text;
using Newtonsoft.Json;
using System.Net;
using System.Linq;
using GarveTix;
using DAL;
using DAL.Models;
using System.Security.Cryptography;
using GarveTix.Models;
using pelritoMXD;

namespace GarveTix.Tasks
{
    public class ProcessNewDataIntoJFL : TaskBase
    {
        private readonly string integrationServer = ConfigurationManager.AppSettings["IntegrationServer"];
        private readonly string username = ConfigurationManager.AppSettings["Username"];
        private readonly string password = ConfigurationManager.AppSettings["Password"];
        private readonly string company = ConfigurationManager.AppSettings["Company"];
        private readonly string featClass = ConfigurationManager.AppSettings["FeatClass"];
        private readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];
        private readonly string exportFolder = ConfigurationManager.AppSettings["JFLExportFolder"];

        public ProcessNewDataIntoJFL(Trigger trigger, System.IO.FileInfo logFile) : base("Process New Data Into JFL", "Performs the processing of new data.", trigger, logFile)
        {
            this.Log.Info("Performs the processing of new data.");
            this.Log.Debug(String.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }

        public void WriteHeaders(string fileName, JToken assets)
        {
            var headers = "";

            foreach (var header in assets.Children<JProperty>())
            {
                if (header.Name == "json")
                {
                    JObject columns = (JObject)JsonConvert.DeserializeObject(header.Value.ToString());
                    foreach (var column in columns)
                    {
                        headers += column.Key + ",";
                    }
                }
                else
                    headers += header.Name + ",";
            }
            headers = headers.TrimEnd(',') + "\r\n";

            System.IO.File.AppendAllText(fileName, headers);
        }

        public override void Execute()
        {
            this.Log.Info("JFL - Checking for portal activity.");

            // set up stopwatch to calculate running time
            var stopwatch = new System.Diagnostics.Stopwatch();
            stopwatch.Start();
            try
            {
                DateTime lastimported = new DateTime();
                Directory.CreateDirectory(exportFolder);
                if (File.Exists(exportFolder + "JFLLastImported.txt"))
                    lastimported = DateTime.Parse(File.ReadAllText(exportFolder + "JFLLastImported.txt"));
                else
                    File.AppendAllText(exportFolder + "JFLLastImported.txt", lastimported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));

                string requestContent = "/api/getdata?username=" + username + "&password=" + Uri.EscapeDataString(password) + "&company=" + company + "&featclass=" + featClass + "&startdate=" + lastimported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff");
                String url = integrationServer + requestContent;
                string loggedUrl = url.Replace("&password=" + Uri.EscapeDataString(password) + "&", "&password=****&");

                this.Log.Info("  connecting to: " + loggedUrl);

                WebRequest request = WebRequest.Create(url);
                request.Method = "POST";
                request.ContentLength = 0;
                WebResponse response = request.GetResponse();
                using (var streamReader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                {
                    string responseContent = streamReader.ReadToEnd();
                    if (responseContent != "")
                    {
                        JObject result = (JObject)JsonConvert.DeserializeObject(responseContent);
                        string jsonData = result["jsonData"].ToString();
                        if (jsonData != "")
                        {
                            Directory.CreateDirectory(exportFolder);
                            JArray jsonResults = (JArray)JsonConvert.DeserializeObject(jsonData);
                            foreach (var asset in jsonResults)
                            {
                                this.Log.Info("  Storing CoU foid " +  asset["foid"]?.ToString() + " into JFL");
                                string guid = Guid.NewGuid().ToString().Substring(1, 6);
                                string fileName = exportFolder + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + " - " + guid + ".jfl";

                                var Results = "";

                                JObject columns = (JObject)JsonConvert.DeserializeObject(asset["json"].ToString());
                                foreach (var column in columns)
                                {
                                    Results += column.Key + ":\"" + column.Value.ToString() + "\",";
                                }

                                var row = $"{{_CLASS:\"{asset["featclass"]}\",_FOID:\"{asset["foid"]}\",_GEOM:\"{asset["geom"]}\",{Results.TrimEnd(',')}}}";

                                if (asset == jsonResults.Last())
                                    System.IO.File.AppendAllText(fileName, row);
                                else
                                    System.IO.File.AppendAllText(fileName, row + ",\r\n");
                            }

                            if (jsonResults.Count > 0)
                            {
                                DateTime lastImported = jsonResults.LastOrDefault()["modified"].Value<DateTime>();
                                System.IO.File.WriteAllText(exportFolder + "JFLLastImported.txt", lastImported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                this.Log.Error("Error " + ex);
            }
            finally
            {
                // log the time taken for the process
                stopwatch.Stop();
                this.Log.Info("  Completed the process in " + stopwatch.Elapsed.ToString());
            }

            this.Log.Info("JFL - Finished.");
        }
    }
}
