using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using Tasks.Base;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Runtime.InteropServices;
using pelrito;

namespace GarveTix.Tasks
{
    public class ProcessNewDataIntoSqlLite : TaskBase
    {
        private readonly string exportFolder = ConfigurationManager.AppSettings["ESRIExportFolder"];
        private readonly string integrationServer = ConfigurationManager.AppSettings["IntegrationServer"];
        private readonly string username = ConfigurationManager.AppSettings["Username"];
        private readonly string password = ConfigurationManager.AppSettings["Password"];
        private readonly string company = ConfigurationManager.AppSettings["Company"];
        private readonly string featClass = ConfigurationManager.AppSettings["FeatClass"];
        private readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];

        public ProcessNewDataIntoSqlLite(Trigger trigger, FileInfo logFile)
            : base("Process New Data Into SQL Lite", "Performs the processing of new data.", trigger, logFile)
        {
            this.Log.Info("Performs the processing of new data.");
            this.Log.Debug($"Parameter 'trigger' is '{trigger.ToString()}'");
        }

        public void WriteHeaders(string fileName, JToken assets)
        {
            var headers = "";
            foreach (var attr in assets.Children<JProperty>())
            {
                if (attr.Name == "json")
                {
                    //okay so we need to go through the attributes and pull out the json and parse all that out...
                    var args = (JObject)JsonConvert.DeserializeObject(attr.Value.ToString());

                    foreach (KeyValuePair<string, JToken> arg in args)
                    {
                        headers += arg.Key + ",";
                    }
                }
                else headers += attr.Name + ",";
            }

            headers = headers.TrimEnd(',') + "\r\n";
            File.AppendAllText(fileName, headers);
        }

        public override void Execute()
        {
            Log.Info("started the processing of new data.");

            var stopWatch = new Stopwatch();
            stopWatch.Start();

            try
            {
                DateTime lastImportDate = new DateTime();
                System.IO.Directory.CreateDirectory(this.exportFolder);
                if (File.Exists(this.exportFolder + "SqlLiteLastImported.txt")) lastImportDate = DateTime.Parse(File.ReadAllText(this.exportFolder + "SqlLiteLastImported.txt"));
                else File.AppendAllText(this.exportFolder + "SqlLiteLastImported.txt", lastImportDate.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));

                

                // Create REST Request
                var requestContent = $"/api/getdata?username={username}&password={Uri.EscapeDataString(password)}&company={company}&featclass={featClass}&startdate={lastImportDate.ToString("dd/MMM/yyyy HH:mm:ss.fffffff")}";
                var requestUrl = integrationServer + requestContent;
                Log.Info($"Attempting to connect to: {integrationServer}/api/getdata");
                WebRequest request = WebRequest.Create(requestUrl);

                // POST request.
                request.Method = "POST";
                request.ContentLength = 0;

                // Get the response.
                WebResponse response = request.GetResponse();

                using (StreamReader streamReader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                {
                    string responseContent = streamReader.ReadToEnd();
                    
                    if (responseContent != "")
                    {
                        var responseObject = (JObject)JsonConvert.DeserializeObject(responseContent);
                        string jsonData = responseObject["jsonData"].ToString();

                        if (jsonData != "")
                        {
                            System.IO.Directory.CreateDirectory(this.exportFolder);
                            
                            
                            // Deserialize JSON data into an array of features.
                            var features = (JArray)JsonConvert.DeserializeObject(jsonData);

                            foreach (var feature in features)
                            {
                                Log.Info("Processing foid " + feature["foid"]?.ToString() + " into JFL");

                                string uniqueId = Guid.NewGuid().ToString().Substring(1, 6);
                                string path = this.exportFolder + (DateTime.Now.ToString("ddMMyyyyHHmmssfff") + " - " + uniqueId) + ".jfl";

                                string dataString = "";
                                var data = (JObject)JsonConvert.DeserializeObject(feature["json"].ToString());
                                foreach (KeyValuePair<string, JToken> arg in data)
                                {
                                    dataString = dataString + arg.Key + ":\"" + arg.Value.ToString() + "\",";

                                }

                                string content = $"{{_CLASS:\"{feature["featclass"]}\",_FOID:\"{feature["foid"]}\",_GEOM:\"{feature["geom"]}\",{dataString.TrimEnd(',')}}}";

                                if (feature == features.Last()) File.AppendAllText(path, content); 
                                else File.AppendAllText(path, content + ",\r\n");
                                
                                pelritoExternalData.DesktopExternalDataSource aExternalDataSource = new pelritoExternalData.DesktopExternalDataSource();
                                aExternalDataSource.LoadExternalDBFromJFL(this.intergrationDatabase, path);


                                DateTime lastDate = feature["modified"].Value<DateTime>();
                                File.WriteAllText(this.exportFolder + "SqlLiteLastImported.txt", lastDate.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));

                            }

                        }
                    }
                    

                }
            }
            catch (Exception e)
            {
                Log.Error("Error " + e?.ToString());
            }
            finally
            {
                stopWatch.Stop();
                Log.Info("Completed the process in " + stopWatch.Elapsed);
            }

            Log.Info("Finished the processing of new data.");
        }
    }
}
