/*
 * Uploads recently created images from the local folder to the FTP path, and skips files the
 * server already has unless their names appear in a local sync.db file. UploadImages makes sure
 * the .sync folder and file exist, counts the matching files for progress messages, and loads
 * sync.db keyed by each line's first comma field. It then walks the same filtered file list and
 * decides for each file whether to upload it.
 */
using FTP;
using Tasks.Base;
using System;
using System.Configuration;
using System.IO;
using System.Linq;

namespace BRIRERA.Tasks
{
    public class DailyImageUploader : TaskBase
    {
        private readonly string ftpServer = ConfigurationManager.AppSettings["ESBFTPServer"];
        private readonly string ftpUsername = ConfigurationManager.AppSettings["BRIRERAUsername"];
        private readonly string ftpPassword = ConfigurationManager.AppSettings["BRIRERAPassword"];
        private readonly string ftpPath = ConfigurationManager.AppSettings["ESBFTPPath"];
        private readonly string folderPath = ConfigurationManager.AppSettings["BRIRERAFolderPath"];
        private readonly string extension = ConfigurationManager.AppSettings["BRIRERAExtension"];
        /// <summary>
        /// This is parsed at construction, so a missing or non-numeric setting throws before
        /// Execute runs. The value is added to today's date, so -7 selects files created in the
        /// last seven days plus today, and 0 selects only today's files.
        /// </summary>
        private readonly int checkDays = int.Parse(ConfigurationManager.AppSettings["BRIRERACheckDays"]);

        public DailyImageUploader(Trigger trigger, FileInfo logFile)
            : base("Process Daily Images.", "Sends images to FTP Site.", trigger, logFile)
        {
            Log.Info("Process Images.");
            Log.Debug(string.Format("Parameter 'trigger' is '{0}'", trigger));
        }

        public override void Execute()
        {
            Log.Info("Executing image uploader");

            Log.Debug("Preparing to upload images.");
            UploadImages();
            Log.Info("Finished uploading images.");
        }

        private void UploadImages()
        {
            FTPHandler handler = new FTPHandler(ftpServer, ftpUsername, ftpPassword);

            // The folder path is joined by plain concatenation, here and for uploads, so the
            // setting must end with a backslash.
            Directory.CreateDirectory(folderPath + ".sync");

            var path = folderPath + ".sync\\sync.db";

            if (!File.Exists(path))
            {
                File.Create(path).Close();
            } 
            
            long fileCount = Directory.GetFiles(folderPath, extension).Where(f => new FileInfo(f).CreationTime.Date >= DateTime.Today.AddDays(checkDays)).Count();

            Log.Info("Found " + fileCount + " images.");

            // A repeated first field, which includes two blank lines, makes ToDictionary throw.
            // This line is outside the per-file try, so that stops the whole upload.
            var fileList = File.ReadLines(path).Select(line => line.Split(',')).ToDictionary(items => items[0], items => items);

            int x = 1;

            foreach (string file in Directory.GetFiles(folderPath, extension).Where(f => new FileInfo(f).CreationTime.Date >= DateTime.Today.AddDays(checkDays)))
            {
                if(file != "") { 
                    try
                    {
                        string fileName = Path.GetFileName(file);

                        bool exists = handler.FileExists(ftpPath + fileName);

                        // A name listed in sync.db is uploaded even when the server already has
                        // it. Any other file is uploaded only when the FTP existence check returns
                        // false.
                        if (fileList.ContainsKey(fileName) || !exists)
                        {
                            handler.Upload(ftpPath + fileName, folderPath + fileName);
                            Log.Info("Processing file: " + x + "/" + fileCount + " - " + fileName + " uploaded.");
                        } else
                        {
                            Log.Info("Processing file: " + x + "/" + fileCount + " - " + fileName + " already exists.");
                        }
                        x++;
                    }
                    catch (Exception e)
                    {
                        // A failure on one file is logged and the loop goes on. x still advances,
                        // so later progress numbers stay in step with fileCount.
                        Log.Error("Error: " + e.InnerException);
                        x++;
                        continue;
                    }
                }
            }
        }
    }
}
