/*
 * Compares the number of image files in the local K-Matic folder with the number the FTP server
 * reports, and emails an alert when they differ. Execute counts the local folder first, then the
 * FTP path, then compares the two counts.
 */
using FTP;
using Tasks.Base;
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using Email;

namespace BRIRERA.Tasks
{
    public class CountImages : TaskBase
    {
        /// <summary>
        /// Settings are read once, when each instance is built. The FTP keys are the same ones the
        /// upload tasks read, so all three tasks look at the same server folder.
        /// </summary>
        private readonly string ftpServer = ConfigurationManager.AppSettings["ESBFTPServer"];
        private readonly string ftpUsername = ConfigurationManager.AppSettings["BRIRERAUsername"];
        private readonly string ftpPassword = ConfigurationManager.AppSettings["BRIRERAPassword"];
        private readonly string ftpPath = ConfigurationManager.AppSettings["ESBFTPPath"];
        private readonly string folderPath = ConfigurationManager.AppSettings["BRIRERAFolderPath"];
        private readonly string extension = ConfigurationManager.AppSettings["BRIRERAExtension"];

        public CountImages(Trigger trigger, FileInfo logFile)
            : base("Counts Images on FTP and K-Matic.", "Perform a count of the images on FTP and K-matic servers for comparison.", trigger, logFile)
        {
            Log.Info("Process counting.");
            Log.Debug(string.Format("Parameter 'trigger' is '{0}'", trigger));
        }

        public override void Execute()
        {
            Log.Info("Executing the count of files on K-Matic and FTP Server");

            Log.Info("Preparing to count K-Matic files.");
            long kMaticImages = CountKMaticImages();
            Log.Info("Found " + kMaticImages + " files on K-Matic.");
            Log.Info("Completed counting K-Matic images.");


            Log.Info("Preparing to count FTP images.");
            long ftpImages = CountFTPImages();
            Log.Info("Found " + ftpImages + " files on FTP Server.");
            Log.Info("Completed counting FTP files.");


            // Only a difference sends mail. Equal counts, including zero on both sides, end with
            // just the closing log line. A failed send is logged as an error rather than thrown.
            if (kMaticImages != ftpImages)
            {
                Log.Info("WARNING - there is a discrepency between the file.");

                EmailHandler handler = new EmailHandler();

                if(handler.SendEmail("alert.recipient@mail.example", "BRIRERA file mismatch", "There is " + kMaticImages + " files on K-Matic and " + ftpImages + " files on the FTP Server.", "console.alert@mail.example"))
                {
                    Log.Info("Successfully sent e-mail.");
                } else
                {
                    Log.Error("Failed to send e-mail.");
                }
            }

            Log.Info("Finished Counting files on FTP and K-Matic");
        }

        private long CountKMaticImages()
        {
            // The extension setting is passed as a search pattern, so it must be in wildcard form
            // such as *.jpg. Only the top folder is searched, not subfolders.
            return Directory.GetFiles(folderPath, extension).Count();
        }

        private long CountFTPImages()
        {
            FTPHandler ftp = new FTPHandler(ftpServer, ftpUsername, ftpPassword);
            return ftp.FileCount(ftpPath);
        }

    }
}
