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
    public class ProcessNewDataIntoDatabase : TaskBase
    {
        private readonly string integrationServer = ConfigurationManager.AppSettings["IntegrationServer"];
        private readonly string username = ConfigurationManager.AppSettings["Username"];
        private readonly string password = ConfigurationManager.AppSettings["Password"];
        private readonly string company = ConfigurationManager.AppSettings["Company"];
        private readonly string featClass = ConfigurationManager.AppSettings["FeatClass"];
        private readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];
        private readonly string exportFolder = ConfigurationManager.AppSettings["ExportFolder"];

        public ProcessNewDataIntoDatabase(Trigger trigger, System.IO.FileInfo logFile) : base("Process New Data Into Database", "Performs the processing of new data.", trigger, logFile)
        {
            this.Log.Info("Performs the processing of new data.");
            this.Log.Debug(String.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }

        public override void Execute()
        {
            this.Log.Info("Starting Assignment Processing.");

            // set up stopwatch to calculate running time
            var stopwatch = new System.Diagnostics.Stopwatch();
            stopwatch.Start();
            try
            {
                DateTime lastimported = new DateTime();
                Directory.CreateDirectory(exportFolder);
                if (File.Exists(exportFolder + "DatabaseLastImported.txt"))
                    lastimported = DateTime.Parse(File.ReadAllText(exportFolder + "DatabaseLastImported.txt"));
                else
                    File.AppendAllText(exportFolder + "DatabaseLastImported.txt", lastimported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));

                string LargeDataSet = "/api/getdata?username=" + username + "&password=" + Uri.EscapeDataString(password) + "&company=" + company + "&featclass=" + featClass + "&startdate=" + lastimported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff");
                String url = integrationServer + LargeDataSet;
                string loggedUrl = url.Replace("&password=" + Uri.EscapeDataString(password) + "&", "&password=****&");

                this.Log.Info("Attempting to connect to: " + loggedUrl);

                WebRequest request = WebRequest.Create(url);
                request.Method = "POST";
                request.ContentLength = 0;
                WebResponse response = request.GetResponse();
                using (var streamReader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                {
                    string str = streamReader.ReadToEnd();
                    if (str != "")
                    {
                        JObject result = (JObject)JsonConvert.DeserializeObject(str);
                        string jsonData = result["jsonData"].ToString();
                        if (jsonData != "")
                        {
                            JArray jsonResults = (JArray)JsonConvert.DeserializeObject(jsonData.ToString());
                            foreach (var asset in jsonResults)
                            {
                                Dictionary<string, object> Columns = new Dictionary<string, object>();
                                var jarjs = asset.Children<JProperty>();
                                foreach (var header in asset.Children<JProperty>())
                                {
                                    if (header.Name == "json")
                                    {
                                        foreach (JToken columnobj in header.Value)
                                        {
                                            var columns = (JProperty)columnobj;
                                            if (Columns.ContainsKey(columns.Name.ToLower()))
                                                Columns[columns.Name.ToLower()] = columns.Value;
                                            else
                                                Columns.Add(columns.Name.ToLower(), columns.Value);
                                        }
                                    }
                                    else
                                    {
                                        if (Columns.ContainsKey(header.Name))
                                            Columns[header.Name] = header.Value;
                                        else
                                            Columns.Add(header.Name, header.Value);
                                    }
                                }

                                {
                                    string schema = "";
                                    string table = Columns["featclass"].ToString();
                                    SQLServerHandler sqlHandler = new SQLServerHandler();
                                    sqlHandler.ConnectionString = intergrationDatabase;
                                     
                                    TableSchema ts = new TableSchema();
                                    this.Log.Info("Checking table exists.");
                                    if (!sqlHandler.CheckTableExists(schema, table))
                                    {
                                        this.Log.Info("Creating table.");
                                        string sql = ts.ColumnAsCreateTable(Columns);
                                        bool success = sqlHandler.ExecuteSQLReturnBool(sql);
                                        if (success)
                                        {
                                            this.Log.Info("Adding created field.");
                                            string sql3 = ts.AddTimestampToColumn(schema, table, "created");
                                            success = sqlHandler.ExecuteSQLReturnBool(sql3);
                                            this.Log.Info("Adding modified field.");
                                            string sqlmod = ts.AddTimestampToColumn(schema, table, "modified");
                                            success = sqlHandler.ExecuteSQLReturnBool(sqlmod);
                                        }
                                        sqlHandler.CreateLastUpdateTable(schema, table);
                                    }

                                    this.Log.Info("Getting table schema.");                               
                                    ts = sqlHandler.GetTableDefinition(schema, table);

                                    this.Log.Info("Checking if foid " + Columns["foid"].ToString() + " exists.");
                                    int oidExits = sqlHandler.FindFoid(schema, table, company, Columns["foid"].ToString());
                                    if (oidExits == 0)
                                    {
                                        this.Log.Info("Inserting data into sql.");
                                        string sql2 = ts.ColumnsAsInsert(Columns);
                                        int inserted = sqlHandler.ExecuteSQLReturnId(sql2);
                                    }
                                    else
                                    {
                                        this.Log.Info("Updating existing data in sql.");
                                        Columns.Add("id", oidExits);
                                        string sql4 = ts.ColumnsAsUpdate(Columns);
                                        int updated = sqlHandler.ExecuteSQLReturnId(sql4);
                                    }


                                }
                            }

                            if (jsonResults.Count > 0)
                            {
                                DateTime lastImported = (DateTime)jsonResults.LastOrDefault()["modified"].Value<DateTime>();
                                System.IO.File.WriteAllText(exportFolder + "DatabaseLastImported.txt", lastImported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));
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
                var ts = stopwatch.Elapsed;
                // format and display the TimeSpan value.
                this.Log.Info("Completed the process in " + stopwatch.Elapsed.ToString());
            }

            this.Log.Info("Finished the processing of new data.");
        }

    }
}
