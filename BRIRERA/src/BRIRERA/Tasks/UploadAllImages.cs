/*
 * Uploads every matching image in the local folder to the FTP path, with no age filter. It uses
 * the same sync.db rule as the daily uploader: a file is sent when its name is listed in sync.db
 * or the server does not have it. FTPSync creates the .sync folder and an empty sync.db if they
 * are missing, then loads the list before walking the files.
 */
using FTP;
using Tasks.Base;
using System;
using System.Configuration;
using System.IO;
using System.Linq;

namespace BRIRERA.Tasks
{
    public class UploadAllImages : TaskBase
    {
        private readonly string ftpServer = ConfigurationManager.AppSettings["ESBFTPServer"];
        private readonly string ftpUsername = ConfigurationManager.AppSettings["BRIRERAUsername"];
        private readonly string ftpPassword = ConfigurationManager.AppSettings["BRIRERAPassword"];
        private readonly string ftpPath = ConfigurationManager.AppSettings["ESBFTPPath"];
        private readonly string folderPath = ConfigurationManager.AppSettings["BRIRERAFolderPath"];
        private readonly string extension = ConfigurationManager.AppSettings["BRIRERAExtension"];

        public UploadAllImages(Trigger trigger, FileInfo logFile)
            : base("Process All Images.", "Sends images to FTP Site.", trigger, logFile)
        {
            Log.Info("Process Images.");
            Log.Debug(string.Format("Parameter 'trigger' is '{0}'", trigger));
        }

        public override void Execute()
        {
            Log.Info("Executing image uploader");

            Log.Debug("Preparing to upload images.");

            FTPSync();

            Log.Info("Finished uploading images.");
        }

        private void FTPSync()
        {
            FTPHandler handler = new FTPHandler(ftpServer, ftpUsername, ftpPassword);

            // The folder path must end with a backslash, because the .sync folder and the local
            // upload source are both built by concatenation.
            Directory.CreateDirectory(folderPath + ".sync");

            var path = folderPath + ".sync\\sync.db";

            if (!File.Exists(path))
            {
                File.Create(path).Close();
            }

            // This count comes from a separate directory scan from the loop's own scan. If files
            // change between the two scans, the "x/fileCount" progress can go past its total.
            long fileCount = Directory.GetFiles(folderPath, extension).Count();

            Log.Info("Found " + fileCount + " images.");

            // Keys are the text before the first comma on each line. Duplicate keys, two blank
            // lines included, make this throw before any upload starts.
            var fileList = File.ReadLines(path).Select(line => line.Split(',')).ToDictionary(items => items[0], items => items);

            int x = 1;

            foreach (string file in Directory.GetFiles(folderPath, extension))
            {
                if (file != "")
                {
                    try
                    {
                        string fileName = Path.GetFileName(file);

                        bool exists = handler.FileExists(ftpPath + fileName);

                        // Being listed in sync.db forces a re-upload. Otherwise only files that
                        // are absent on the server are sent.
                        if (fileList.ContainsKey(fileName) || !exists)
                        {
                            handler.Upload(ftpPath + fileName, folderPath + fileName);
                            Log.Info("Processing file: " + x + "/" + fileCount + " - " + fileName + " uploaded.");
                        }
                        else
                        {
                            Log.Info("Processing file: " + x + "/" + fileCount + " - " + fileName + " already exists.");
                        }
                        x++;
                    }
                    catch (Exception e)
                    {
                        // Only the inner exception is logged, so the message is empty when the
                        // failure has none. The next file is still processed.
                        Log.Error("Error: " + e.InnerException);
                        x++;
                        continue;
                    }
                }
            }
        }
    }
}
