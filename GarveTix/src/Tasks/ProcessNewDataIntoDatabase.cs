/*
 * Pulls new records from the integration server and stores each one as a row in a SQL Server table
 * named by the record's featclass value. Each record is flattened into a dictionary of column
 * names and values. The table is created from that dictionary when it does not exist yet, and the
 * table's actual definition is then loaded to build the insert or update SQL. The record's foid,
 * together with the configured company, decides between inserting a row and updating an existing
 * one. DatabaseLastImported.txt in the export folder carries the start date between runs and is
 * advanced to the last record's modified value.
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
        /// <summary>
        /// Used as the connection string for the SQLServerHandler created for each record.
        /// </summary>
        private readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];
        /// <summary>
        /// Concatenated directly with the file name, so it needs a trailing path separator.
        /// </summary>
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
                // With no saved file the start date is 0001-01-01, so the first run requests
                // everything and writes that date out for later runs.
                DateTime lastimported = new DateTime();
                Directory.CreateDirectory(exportFolder);
                if (File.Exists(exportFolder + "DatabaseLastImported.txt"))
                    lastimported = DateTime.Parse(File.ReadAllText(exportFolder + "DatabaseLastImported.txt"));
                else
                    File.AppendAllText(exportFolder + "DatabaseLastImported.txt", lastimported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff"));

                // Unlike the CSV task, no srid parameter is sent.
                string requestContent = "/api/getdata?username=" + username + "&password=" + Uri.EscapeDataString(password) + "&company=" + company + "&featclass=" + featClass + "&startdate=" + lastimported.ToString("dd/MMM/yyyy HH:mm:ss.fffffff");
                String url = integrationServer + requestContent;
                // Masked copy for the log; it matches because "&company" always follows the
                // password.
                string loggedUrl = url.Replace("&password=" + Uri.EscapeDataString(password) + "&", "&password=****&");

                this.Log.Info("Attempting to connect to: " + loggedUrl);

                WebRequest request = WebRequest.Create(url);
                request.Method = "POST";
                request.ContentLength = 0;
                // A failed request throws here, the run ends in the catch, and the saved start
                // date is left as it was.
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
                            // jsonData is itself a JSON string holding the record array, so it is
                            // parsed a second time.
                            JArray jsonResults = (JArray)JsonConvert.DeserializeObject(jsonData);
                            foreach (var asset in jsonResults)
                            {
                                // Values are kept as JTokens; a later property with the same key
                                // replaces an earlier one instead of throwing.
                                Dictionary<string, object> Columns = new Dictionary<string, object>();
                                foreach (var header in asset.Children<JProperty>())
                                {
                                    if (header.Name == "json")
                                    {
                                        // The json value is walked as a token, so its properties
                                        // become columns only when it arrives as a JSON object.
                                        // Keys are lowercased, so "FOID" and "foid" both land on
                                        // "foid", with the later one kept.
                                        foreach (JToken columnobj in header.Value)
                                        {
                                            var column = (JProperty)columnobj;
                                            if (Columns.ContainsKey(column.Name.ToLower()))
                                                Columns[column.Name.ToLower()] = column.Value;
                                            else
                                                Columns.Add(column.Name.ToLower(), column.Value);
                                        }
                                    }
                                    else
                                    {
                                        // Top-level names keep their case, so the lookups of
                                        // "featclass" and "foid" below find them only when they
                                        // come in lowercase or inside json.
                                        if (Columns.ContainsKey(header.Name))
                                            Columns[header.Name] = header.Value;
                                        else
                                            Columns.Add(header.Name, header.Value);
                                    }
                                }

                                {
                                    // An empty schema name is passed to every handler call below.
                                    string schema = "";
                                    // The table comes from each record, not from the FeatClass
                                    // setting, so one batch can fill several tables. A record
                                    // without featclass throws here and ends the run without
                                    // advancing the start date.
                                    string table = Columns["featclass"].ToString();
                                    SQLServerHandler sqlHandler = new SQLServerHandler();
                                    sqlHandler.ConnectionString = intergrationDatabase;
                                     
                                    TableSchema ts = new TableSchema();
                                    this.Log.Info("Checking table exists.");
                                    // When the table is missing, the first record seen for it
                                    // defines its columns.
                                    if (!sqlHandler.CheckTableExists(schema, table))
                                    {
                                        this.Log.Info("Creating table.");
                                        string sql = ts.ColumnAsCreateTable(Columns);
                                        bool success = sqlHandler.ExecuteSQLReturnBool(sql);
                                        // The created and modified timestamp columns are added
                                        // only when the CREATE statement reports success.
                                        if (success)
                                        {
                                            this.Log.Info("Adding created field.");
                                            string createdSql = ts.AddTimestampToColumn(schema, table, "created");
                                            sqlHandler.ExecuteSQLReturnBool(createdSql);
                                            this.Log.Info("Adding modified field.");
                                            string modifiedSql = ts.AddTimestampToColumn(schema, table, "modified");
                                            sqlHandler.ExecuteSQLReturnBool(modifiedSql);
                                        }
                                        // The last-update table is created whenever the main table
                                        // was missing, whatever the CREATE result was.
                                        sqlHandler.CreateLastUpdateTable(schema, table);
                                    }

                                    this.Log.Info("Getting table schema.");                               
                                    // Reloading replaces the empty TableSchema, so the SQL below
                                    // is built from the table as it stands, including columns
                                    // added above.
                                    ts = sqlHandler.GetTableDefinition(schema, table);

                                    this.Log.Info("Checking if foid " + Columns["foid"].ToString() + " exists.");
                                    // A result of 0 is taken to mean no row exists yet for this
                                    // company and foid.
                                    int existingId = sqlHandler.FindFoid(schema, table, company, Columns["foid"].ToString());
                                    if (existingId == 0)
                                    {
                                        this.Log.Info("Inserting data into sql.");
                                        string insertSql = ts.ColumnsAsInsert(Columns);
                                        sqlHandler.ExecuteSQLReturnId(insertSql);
                                    }
                                    else
                                    {
                                        this.Log.Info("Updating existing data in sql.");
                                        // The found id is added to the columns so the update SQL
                                        // can target that row.
                                        Columns.Add("id", existingId);
                                        string updateSql = ts.ColumnsAsUpdate(Columns);
                                        sqlHandler.ExecuteSQLReturnId(updateSql);
                                    }


                                }
                            }

                            // The start date moves only after every record is stored. After a
                            // failure part-way through, the batch is fetched again, and the foid
                            // lookup sends already-stored records to the update branch.
                            if (jsonResults.Count > 0)
                            {
                                DateTime lastImported = jsonResults.LastOrDefault()["modified"].Value<DateTime>();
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
                this.Log.Info("Completed the process in " + stopwatch.Elapsed.ToString());
            }

            this.Log.Info("Finished the processing of new data.");
        }

    }
}
