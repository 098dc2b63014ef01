/*
 * Pulls new records from an integration server and writes each record to its own CSV file. The
 * query's start date is read from CSVLastImported.txt in the export folder and, once a batch is
 * written, is advanced to the "modified" value of the batch's last record. Each record's top-level
 * properties become columns, and the object in its "json" property is expanded into further
 * columns. WriteHeaders and Execute walk the properties in the same order, so header names and
 * values line up. When DownloadImages is on, values mentioning ".jpg" are queued as .drf files for
 * the Downloader task.
 */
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
using DAL.Extensions;
using System.Security.Cryptography;
using GarveTix.Models;
using pelritoMXD;

namespace GarveTix.Tasks
{
    public class ProcessNewDataIntoCSV : TaskBase
    {
        private readonly string integrationServer = ConfigurationManager.AppSettings["IntegrationServer"];
        private readonly string username = ConfigurationManager.AppSettings["Username"];
        private readonly string password = ConfigurationManager.AppSettings["Password"];
        private readonly string company = ConfigurationManager.AppSettings["Company"];
        private readonly string featClass = ConfigurationManager.AppSettings["FeatClass"];
        private readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];
        /// <summary>
        /// Concatenated directly with file names, so it needs a trailing path separator.
        /// </summary>
        private readonly string exportFolder = ConfigurationManager.AppSettings["CSVExportFolder"];

        public ProcessNewDataIntoCSV(Trigger trigger, System.IO.FileInfo logFile) : base("Process New Data Into CSV", "Performs the processing of new data.", trigger, logFile)
        {
            this.Log.Info("Performs the processing of new data.");
            this.Log.Debug(String.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }

        /// <summary>
        /// Builds one header line from a record and appends it. Example: a record with foid, json
        /// {"a":..,"b":..} and modified gives "foid,a,b,modified" followed by CRLF.
        /// </summary>
        public void WriteHeaders(string fileName, JToken assets)
        {
            var headers = "";

            foreach (var header in assets.Children<JProperty>())
            {
                if (header.Name == "json")
                {
                    // The json value is turned back into text and parsed, so it works whether the
                    // server embeds it as a JSON string or as an object; the parsed result must be
                    // an object for the cast.
                    JObject columns = (JObject)JsonConvert.DeserializeObject(header.Value.ToString());
                    foreach (var column in columns)
                    {
                        headers += column.Key + ",";
                    }
                }
                else
                    headers += header.Name + ",";
            }
            // Only the final comma is removed; names are written as they are, without quoting.
            headers = headers.TrimEnd(',') + "\r\n";

            System.IO.File.AppendAllText(fileName, headers);
        }

        public override void Execute()
        {
            this.Log.Info("started API CSV call.");

            // set up stopwatch to calculate running time
            var stopwatch = new System.Diagnostics.Stopwatch();
            stopwatch.Start();
            try
            {
                // A new DateTime is 0001-01-01 00:00, so with no saved file the first run requests
                // every record since then, and that date is written out for later runs.
                DateTime lastimported = new DateTime();
                Directory.CreateDirectory(exportFolder);
                if (File.Exists(exportFolder + "CSVLastImported.txt"))
                    lastimported = DateTime.Parse(File.ReadAllText(exportFolder + "CSVLastImported.txt"));
                else
                    File.AppendAllText(exportFolder + "CSVLastImported.txt", lastimported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));

                string srid = ConfigurationManager.AppSettings["SRID"];
                // Every parameter travels in the query string and the POST has no body; only the
                // password is URL-escaped.
                string requestContent = "/api/getdata?username=" + username + "&password=" + Uri.EscapeDataString(password) + "&company=" + company + "&featclass=" + featClass + "&startdate=" + lastimported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff") + "&srid=" + srid;
                String url = integrationServer + requestContent;
                // The masked copy is only for logging. The replacement matches because the escaped
                // password is always followed by "&company".
                string loggedUrl = url.Replace("&password=" + Uri.EscapeDataString(password) + "&", "&password=****&");

                this.Log.Info("  Attempting to connect to: " + loggedUrl);

                WebRequest request = WebRequest.Create(url);
                request.Method = "POST";
                request.ContentLength = 0;
                // A failed request throws here, ending the run in the catch without touching
                // CSVLastImported.txt.
                WebResponse response = request.GetResponse();
                using (var streamReader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                {
                    string responseContent = streamReader.ReadToEnd();
                    // An empty body, or an empty jsonData below, means nothing is written and the
                    // saved start date stays as it was.
                    if (responseContent != "")
                    {
                        JObject result = (JObject)JsonConvert.DeserializeObject(responseContent);
                        // jsonData holds the record array as a JSON string, so it is parsed a
                        // second time below.
                        string jsonData = result["jsonData"].ToString();
                        if (jsonData != "")
                        {
                            Directory.CreateDirectory(exportFolder);
                            JArray jsonResults = (JArray)JsonConvert.DeserializeObject(jsonData);
                            foreach (var asset in jsonResults)
                            {
                                this.Log.Info("  Processing foid " + asset["foid"]?.ToString() + " into CSV");
                                // Six hex characters of a new Guid are added to the millisecond
                                // timestamp, so records handled within the same millisecond still
                                // get separate files.
                                string guid = Guid.NewGuid().ToString().Substring(1, 6);
                                string fileName = exportFolder + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + " - " + guid + ".csv";
                                WriteHeaders(fileName, asset);

                                var Results = "";
                                var feature = asset["foid"].ToString();

                                // Reset for each record and filled only from its json property, so
                                // the image scan below sees only those values; a record without
                                // json queues nothing.
                                JObject columns = new JObject();
                                foreach (var header in asset.Children<JProperty>())
                                {
                                    if (header.Name == "json")
                                    {
                                        columns = (JObject)JsonConvert.DeserializeObject(header.Value.ToString());
                                        foreach (var column in columns)
                                        {
                                            // Values go through DataReaderExtension.Field with ","
                                            // as the delimiter, in the same order WriteHeaders
                                            // used for the names.
                                            Results += DataReaderExtension.Field(column.Value?.ToString(), ",") + ",";
                                        }
                                    }
                                    else
                                    {
                                        Results += DataReaderExtension.Field(header.Value?.ToString(), ",") + ",";
                                    }
                                }

                                // The file ends up holding the header line plus this single data
                                // row, which has no line ending.
                                System.IO.File.AppendAllText(fileName, Results.TrimEnd(','));

                                bool downloadimages = ConfigSettings.GetSetting<bool>("DownloadImages", false);
                                bool jobnameisfolder = false;
                                if (downloadimages)
                                {
                                    foreach (var column in columns)
                                    {
                                        // The match ignores case and may occur anywhere in the
                                        // value, so "photos/A.JPG" also queues a download.
                                        if (column.Value.ToString().ToLower().Contains(".jpg"))
                                        {
                                            DownloadRequest downloadRequest = new DownloadRequest();
                                            downloadRequest.Company = company;
                                            // Example: FileServer F, company C and value v give
                                            // the source F + "/store/C/v".
                                            downloadRequest.Source = String.Format(ConfigurationManager.AppSettings["FileServer"] + "/store/{0}/{1}", company, column.Value);
                                            downloadRequest.Destination = String.Format("{0}/", asset["jobname"]);
                                            if (!jobnameisfolder)
                                            {
                                                downloadRequest.Destination = "/"; //only download to the parent. 
                                            }

                                            // The request goes straight into the Downloader's
                                            // queue folder, with the .drf extension that task
                                            // looks for; the setting is concatenated, so it needs
                                            // a trailing separator.
                                            string queue = ConfigSettings.GetSetting<string>("DownloaderQueue", null);
                                            string requestFile = DateTime.Now.ToString("ddMMyyyyHHmmssfff") + "-" + Guid.NewGuid().ToString().Substring(1, 6) + ".drf";
                                            File.WriteAllText(queue + requestFile, JsonConvert.SerializeObject(downloadRequest));
                                        }
                                    }
                                }
                            }
                            // The start date moves only after every record has been written. A
                            // failure part-way through leaves it unchanged, so the whole batch is
                            // requested again on the next run.
                            if (jsonResults.Count > 0)
                            {
                                // Only the last array element's modified value is read and saved
                                // as the next start date.
                                DateTime lastImported = jsonResults.LastOrDefault()["modified"].Value<DateTime>();
                                System.IO.File.WriteAllText(exportFolder + "CSVLastImported.txt", lastImported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));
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

            this.Log.Info("API check complete.");
        }

    }
}
