/*
 * Uploads recently changed config files from the local config folder to the cloud file share named
 * by KConfigShare, mirroring each file's path without its drive root. Execute selects every file,
 * at any depth, written on or after today plus the BackupConfigsDays setting. Under the share
 * account's network credentials, it compares each file's hash code with that of the remote copy
 * and uploads only when they differ. Local files are never deleted, and the total run time is
 * logged at the end.
 */
namespace Digitiser.Tasks
{
    using System;
    using System.Configuration;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using DAL.Extensions;
    using Digitiser.Models;
    using global::Tasks.Base;
    using log4net.Core;
    using Microsoft.Azure.Storage.DataMovement;
    using Tools.Network;

    /// <summary>
    /// Performs backup of Config files
    /// </summary>
    public class BackupConfigs : TaskBase
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="BackupConfigs"/> class.
        /// </summary>
        /// <param name="trigger">The trigger.</param>
        /// <param name="logFile">The log file.</param>
        public BackupConfigs(Trigger trigger, FileInfo logFile)
            : base(
                "Process BackupConfig",
                "Performs backup of configs",
                trigger,
                logFile)
        {
            this.Log.Info("Performs backup of configs");

            this.Log.Debug($"Parameter '{nameof(trigger)}' is '{trigger.ToString()}'");
        }

        public override void Execute()
        {
            this.Log.Info("Processing backup of configs");

            // local folder to filter
            string localFolder = QueueLocations.Locations.KMaticFolder;

            Directory.CreateDirectory(localFolder);

            Stopwatch stopwatch = new Stopwatch();
            stopwatch.Start();

            // A missing BackupConfigsDays setting converts to 0, which keeps only files written
            // today.
            int backupConfigsDays = Convert.ToInt32(ConfigurationManager.AppSettings["BackupConfigsDays"]);

            using (Impersonator impersonator = new Impersonator(
            ConfigurationManager.AppSettings["KConfigShareUsername"],
            ConfigurationManager.AppSettings["KConfigShareDomain"],
            ConfigurationManager.AppSettings["KConfigSharePassword"],
            LogonType.LOGON32_LOGON_NEW_CREDENTIALS,
            LogonProvider.LOGON32_PROVIDER_WINNT50))
            {
                // With BackupConfigsDays of -7 the cutoff is seven days before today, so files
                // written in the last seven days and today are backed up and older ones are left
                // alone.
                Directory.EnumerateFiles(localFolder, "*", SearchOption.AllDirectories)
                    .Where(file => File.GetLastWriteTime(file).Date >= DateTime.Today.Date.AddDays(backupConfigsDays))
                    .ToList()
                    .ForEach(file =>
                    {
                        this.Log.Info("Processing file " + file);

                        string fileName = Path.GetFileName(file);
                        // As in archiving, D:\Configs\Site\a.config gives the remote folder
                        // Configs\Site.
                        string archiveFolder = file.Substring(
                            Path.GetPathRoot(file).Length)
                            .Replace(fileName, "")
                            .TrimEnd('\\');

                        CloudStorage cloudStorage = new CloudStorage();
                        cloudStorage.Share = ConfigurationManager.AppSettings["KConfigShare"];

                        int sourceHash = file.GetFileHashCode();
                        // The remote hash is read from the same folder and name the upload would
                        // write to, so a match skips re-uploading a file whose remote copy has the
                        // same hash code.
                        int destinationHash = cloudStorage.GetFileHashCode(archiveFolder + "\\" + fileName);

                        if (sourceHash == destinationHash)
                        {
                            this.Log.Info("MD5 Matches - Skipping upload.");
                        }
                        else
                        {
                            cloudStorage.CopyFile(
                            file,
                            archiveFolder);

                            bool success = cloudStorage.Success;

                            this.Log.Info(cloudStorage.LogMessage);
                            // A failed upload is only logged; the file is tried again on the next
                            // run while it stays within the date window.
                            if (!success)
                            {
                                this.Log.Info(cloudStorage.Error.InnerException);
                            }
                        }

                        this.Log.Info(
                            "Completed processing of file " + file + " in " + cloudStorage.Elapsed.ToString());
                    });
            }

            stopwatch.Stop();

            this.Log.Info(
                "Finished backup of configs in " + stopwatch.Elapsed.ToString());
        }
    }
}
