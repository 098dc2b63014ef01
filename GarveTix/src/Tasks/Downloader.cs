/*
 * Works through a queue folder of download request files. Each run first deletes any .err files.
 * Then, unless a pause marker file exists, it reads each .drf file as a DownloadRequest, fetches
 * its Source URL into a folder under the download location, and moves the request into a Completed
 * subfolder. A failure is recorded inside the request file itself, and after ten attempts the
 * request is moved to a Failed subfolder. ProcessNewDataIntoCSV writes .drf files into the queue
 * named by the same DownloaderQueue key.
 */
using Tasks.Base;
using System;
using System.Configuration;
using System.IO;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using System.Net;
using System.Linq;
using GarveTix.Models;

namespace GarveTix.Tasks
{
    public class Downloader : TaskBase
    {
        /// <summary>
        /// Joined to file names by plain concatenation (queue + "~pause.txt", queue + f), so the
        /// setting needs a trailing path separator; the download location below is joined the same
        /// way.
        /// </summary>
        private readonly string queue = ConfigurationManager.AppSettings["DownloaderQueue"];
        private readonly string downloaderLocation = ConfigurationManager.AppSettings["DownloaderLocation"];

        public Downloader(Trigger trigger, System.IO.FileInfo logFile) : base("Downloader", "Performs downloading.", trigger, logFile)
        {
            this.Log.Info("Performs downloading.");
            this.Log.Debug(String.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }

        public override void Execute()
        {
            this.Log.Info("Checking for downloads...");

            // set up stopwatch to calculate running time
            var stopwatch = new System.Diagnostics.Stopwatch();
            stopwatch.Start();
            try
            {
                // Both folders are created on every run, so the first run does not fail on a
                // missing folder.
                Directory.CreateDirectory(queue);
                Directory.CreateDirectory(downloaderLocation);

                var deleteExtensions = new[] { ".err" };
                Directory.EnumerateFiles(queue)
                  .Where(x => deleteExtensions.Any(ext => ext.ToLower() == Path.GetExtension(x).ToLower()))
                  .ToList().ForEach(x => File.Delete(x));

                // Creating ~pause.txt in the queue stops new work. It is checked here and again
                // before each file, so a pause takes effect after the file in progress finishes.
                if (!File.Exists(queue + "~pause.txt")) 
                {
                    var extensions = new[] { ".drf" };
                    // Names are listed once, before processing, so .drf files added during the run
                    // wait for the next run.
                    var files = Directory.EnumerateFiles(queue)
                         .Where(x => extensions.Any(ext => ext.ToLower() == Path.GetExtension(x).ToLower()))
                         .Select(Path.GetFileName)
                         .ToList();
                    this.Log.Info("  Files in queue: " + files.Count.ToString());

                    foreach (var f in files)
                    {
                        if (File.Exists(queue + "~pause.txt"))
                        {
                            break;
                        }

                        // Stays null while the file holds no request it can read; that file is then left as it is.
                        DownloadRequest dr = null;
                        try
                        {
                            var contents = File.ReadAllText(queue + f);
                            // Invalid JSON throws here while dr is still null, so the catch only
                            // logs it and the file stays in the queue unchanged.
                            dr = JsonConvert.DeserializeObject<DownloadRequest>(contents);
                            dr.LastExecution = DateTime.Now.ToString();
                            // The attempt is counted and saved before the download starts, so a
                            // run that dies mid-download still uses up an attempt.
                            dr.DownloadAttempts = dr.DownloadAttempts + 1;
                            File.WriteAllText(queue + f, JsonConvert.SerializeObject(dr));

                            this.Log.Info("  Download Attempts:" + dr.DownloadAttempts.ToString());
                            this.Log.Info("  Attempting download.");
                            using (WebClient client = new WebClient())
                            {
                                Directory.CreateDirectory(downloaderLocation + dr.Destination);
                                var fileName = Path.GetFileName(dr.Source);

                                client.DownloadFile(dr.Source, downloaderLocation + dr.Destination + fileName);
                            }
                            this.Log.Info("  Download succeeded.");

                            //Move Task File to Finished Folder
                            Directory.CreateDirectory(queue + "Completed");
                            // File.Move throws when the target already exists, so an older request
                            // with the same name in Completed is deleted first and then replaced.
                            if (File.Exists(queue + "Completed\\" + f))
                                File.Delete(queue + "Completed\\" + f);
                            File.Move(queue + f, queue + "Completed\\" + f);
                        }
                        catch (Exception ex)
                        {
                            if (dr != null)
                            {
                                dr.LastError = ex.Message;
                                File.WriteAllText(queue + f, JsonConvert.SerializeObject(dr));

                                // Example: on its tenth try the counter goes from 9 to 10 above.
                                // If that download fails, 10 >= 10 and the request moves to
                                // Failed. Failures on tries one to nine leave it queued for the
                                // next run.
                                if (dr.DownloadAttempts >= 10)
                                {
                                    this.Log.Info("  Download attempts exceded.");
                                    // The counter is reset before the move, so a request copied
                                    // back from Failed into the queue gets ten fresh attempts.
                                    dr.DownloadAttempts = 0;
                                    File.WriteAllText(queue + f, JsonConvert.SerializeObject(dr));
                                    this.Log.Info("  Moving file to failed folder");

                                    Directory.CreateDirectory(queue + "Failed");
                                    if (File.Exists(queue + "Failed\\" + f))
                                        File.Delete(queue + "Failed\\" + f);
                                    File.Move(queue + f, queue + "Failed\\" + f);
                                    this.Log.Info("Move succeeded.");
                                }
                            }
                            this.Log.Error("Error " + ex);
                        }
                        finally
                        {
                            stopwatch.Stop();
                            this.Log.Info("  Completed processing of file " + f + " in " + stopwatch.Elapsed.ToString());
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures outside a single file, such as creating folders or listing the queue,
                // end the whole run here.
                this.Log.Error("Error " + ex);
            }
            finally
            {
                // log the time taken for the process
                stopwatch.Stop();
                this.Log.Info("  Download Check completed in " + stopwatch.Elapsed.ToString());
            }

            this.Log.Info("Download Check Complete");
        }
    }
}
