/*
 * Exports a company's "NewMeterReading" rows from the integration database to a timestamped CSV,
 * uploads it to the portal, and only after a successful upload calls UpdateSched for the same
 * table and company. Execute runs these steps in order and logs any exception instead of throwing.
 */
using System;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using FileHandler;
using GarveTix.Models;
using Newtonsoft.Json;
using Tasks.Base;
using DAL;

namespace GarveTix.Tasks
{
    public class AssignJobsFromDatabase : TaskBase
    {
        private readonly string integrationServer = ConfigurationManager.AppSettings["IntegrationServer"];
        private readonly string username = ConfigurationManager.AppSettings["Username"];
        private readonly string password = ConfigurationManager.AppSettings["Password"];
        private readonly string company = ConfigurationManager.AppSettings["Company"];
        private readonly string featClass = ConfigurationManager.AppSettings["FeatClass"];
        private readonly string intergrationDatabase = ConfigurationManager.AppSettings["IntergrationDatabase"];

        public AssignJobsFromDatabase(Trigger trigger, FileInfo logFile)
            : base("Assign Jobs From Database", "Performs the processing of assigning jobs.", trigger, logFile)
        {
            this.Log.Info("Performs the processing of assigning jobs.");
            this.Log.Debug($"Parameter 'trigger' is '{trigger.ToString()}'");
        }

        /// <summary>
        /// Wraps FileUploader, pointed at the portal's /tracker/uploadfile endpoint with the
        /// configured company, and returns the result of SendFile unchanged.
        /// </summary>
        private async Task<bool> UploadJobs(string file)
        {
            FileUploader aUploader = new FileUploader();
            aUploader.Company = this.company;
            aUploader.File = file;
            aUploader.Host = ConfigurationManager.AppSettings["PortalServer"] + "/tracker/uploadfile";
            return await aUploader.SendFile();
        }

        public override void Execute()
        {
            Log.Info("Started the assigning of jobs.");

            var stopWatch = new Stopwatch();
            stopWatch.Start();
            try
            {
                // Six hex characters of a new GUID keep file names distinct when two runs fall in
                // the same millisecond.
                string uniqueId = Guid.NewGuid().ToString().Substring(1, 6);// Used for info and file naming purposes
                // The CSV goes to MasterConsolePath\Tordavel
                // Daldarix\Assignments\ddMMyyyyHHmmssfff-xxxxxx.csv, where xxxxxx is the run id.
                string path = Path.Combine(ConfigurationManager.AppSettings["MasterConsolePath"], "Tordavel Daldarix", "Assignments", (DateTime.Now.ToString("ddMMyyyyHHmmssfff") + "-" + uniqueId)+ ".csv");

                SQLServerHandler aSQLHandler = new SQLServerHandler();
                aSQLHandler.ConnectionString = this.intergrationDatabase;
                bool bExportSuccess = aSQLHandler.OutputToCSV("", "NewMeterReading",this.company, path);

                // When the export reports failure, nothing is uploaded and UpdateSched is not
                // called.
                if (bExportSuccess)
                {
                    var task = UploadJobs(path);
                    task.Wait();
                    // UpdateSched runs only after a successful upload; on failure the CSV stays on
                    // disk and only a log line records it.
                    if (task.Result)
                    {
                        Log.Info("CSV file uploaded successfully.");
                        aSQLHandler.UpdateSched("", "NewMeterReading", this.company);
                    }
                    else
                    {
                        Log.Info("CSV file upload failed.");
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
                Log.Info("Completed the sending of the email in " + stopWatch.Elapsed);
            }

            Log.Info("Finished processing of the queue");
        }
    }
}
