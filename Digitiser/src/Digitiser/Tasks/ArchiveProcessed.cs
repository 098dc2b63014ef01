/*
 * Archives aged files from the processed folder to a cloud file share and removes the local
 * copies. Execute selects every file under the processed folder, at any depth, whose last write
 * date is on or before today plus the ArchivedDays setting. Under the share account's network
 * credentials, it uploads each file into a remote folder that mirrors its local path without the
 * drive root. A local file is deleted only after its upload succeeds and the remote length equals
 * the local length, so a failed or mismatched file stays in place for the next Execute.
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
    using System.Threading.Tasks;

    /// <summary>
    /// Performs archiving of processed DACs
    /// </summary>
    public class ArchiveProcessed : TaskBase
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ArchiveProcessed"/> class.
        /// </summary>
        /// <param name="trigger">The trigger.</param>
        /// <param name="logFile">The log file.</param>
        public ArchiveProcessed(Trigger trigger, FileInfo logFile)
            : base(
                "Process ArchiveProcessed",
                "Performs archiving of processed DACs",
                trigger,
                logFile)
        {
            this.Log.Info("Performs archiving of processed DACs");

            this.Log.Debug($"Parameter '{nameof(trigger)}' is '{trigger.ToString()}'");

        }

        public override void Execute()
        {
            this.Log.Info("Processing archiving of processed DACs");

            // local folder to process
            string localFolder = QueueLocations.Locations.Digitiser;

            // processed DAC folder to process
            string processedFolder = QueueLocations.Locations.ProcessedFolder;

            // CreateDirectory does nothing for an existing folder; creating the processed folder
            // here keeps the enumeration below from throwing where it was never made.
            Directory.CreateDirectory(localFolder);
            Directory.CreateDirectory(processedFolder);

            Stopwatch stopwatch = new Stopwatch();
            stopwatch.Start();

            // A missing ArchivedDays setting converts to 0, which selects every file written today
            // or earlier; a non-numeric value throws before any file is touched.
            int archivedDays = Convert.ToInt32(ConfigurationManager.AppSettings["ArchivedDays"]);

            // LOGON32_LOGON_NEW_CREDENTIALS is the Windows logon type whose credentials apply only
            // to outbound network connections, so local reads and deletes keep the process's own
            // identity.
            using (Impersonator impersonator = new Impersonator(
            ConfigurationManager.AppSettings["KConfigShareUsername"],
            ConfigurationManager.AppSettings["KConfigShareDomain"],
            ConfigurationManager.AppSettings["KConfigSharePassword"],
            LogonType.LOGON32_LOGON_NEW_CREDENTIALS,
            LogonProvider.LOGON32_PROVIDER_WINNT50))
            {
                // With ArchivedDays of -30 the cutoff is 30 days before today, so a file last
                // written 31 days ago is archived and one written 29 days ago is not; ToList fixes
                // the file list before any file is deleted inside the loop.
                Directory.EnumerateFiles(processedFolder, "*", SearchOption.AllDirectories)
                    .Where(file => File.GetLastWriteTime(file).Date <= DateTime.Today.Date.AddDays(archivedDays))
                    .ToList()
                    .ForEach(file =>
                    {
                        this.Log.Info("Processing file " + file);

                        string fileName = Path.GetFileName(file);
                        // Strips the drive root and the file name: D:\Processed\Batch\a.dac gives
                        // Processed\Batch, the remote folder that receives the upload.
                        string archiveFolder = file.Substring(
                            Path.GetPathRoot(file).Length)
                            .Replace(fileName, "")
                            .TrimEnd('\\');

                        // A new CloudStorage per file keeps Success, LogMessage, Error and Elapsed
                        // describing only this file's copy.
                        CloudStorage cloudStorage = new CloudStorage();
                        cloudStorage.Share = ConfigurationManager.AppSettings["KConfigShare"];

                        cloudStorage.CopyFile(
                            file,
                            archiveFolder);

                        bool success = cloudStorage.Success;

                        this.Log.Info(cloudStorage.LogMessage);
                        if (success)
                        {
                            // Delete the local file only when the remote copy has the same size
                            long localFileSize = new FileInfo(file).Length;
                            // The remote path is built the same way as the upload target, so the
                            // length read is that of the file just copied.
                            long remoteFileSize = cloudStorage.GetFileLength(archiveFolder + "\\" + fileName);
                            if (localFileSize == remoteFileSize)
                            {
                                File.Delete(file);
                            }
                            else
                            {
                                this.Log.Info("File size mismatch.");
                            }
                        }
                        else
                        {
                            this.Log.Info(cloudStorage.Error.InnerException);
                        }

                        this.Log.Info(
                            "Completed processing of file " + file + " in " + cloudStorage.Elapsed.ToString());
                    });
            }

            stopwatch.Stop();

            this.Log.Info(
                "Finished archiving of processed DACs");
        }

        /// <summary>
        /// Walks the backslash-separated parts of archiveFolder from the given directory, creating
        /// each level under the previous one, so Processed\Batch creates Processed and then
        /// Processed/Batch; empty parts from doubled or trailing separators are skipped.
        /// </summary>
        private static void CreateDirectories(Microsoft.Azure.Storage.File.CloudFileDirectory createDirectory, string archiveFolder)
        {
            var parts = archiveFolder.Split(new[] { '\\' }, StringSplitOptions.RemoveEmptyEntries);

            for (var i = 0; i < parts.Length; i++)
            {
                createDirectory = createDirectory.GetDirectoryReference(parts[i]);
                createDirectory.CreateIfNotExists();
            }
        }

        /// <summary>
        /// Always answers true, so when used as an overwrite check every existing destination file
        /// is replaced.
        /// </summary>
        private async System.Threading.Tasks.Task<bool> ShouldOverwriteCallback(object source, object dest)
        {
            return true;
        }

        /// <summary>
        /// File Transfer succeeded.
        /// </summary>
        /// <param name="sender">The sender of the event.</param>
        /// <param name="ex">Event data.</param>
        private void FileTransferredCallback(object sender, TransferEventArgs ex)
        {
            // Logs the source and the destination URI's absolute path; the cast assumes the
            // destination is an Azure file, and any other destination type throws
            // InvalidCastException.
            this.Log.Info(
                string.Format(
                    "Transfer Succeeded {0} -> {1}.",
                    ex.Source,
                    ((Microsoft.Azure.Storage.File.CloudFile)ex.Destination).Uri.AbsolutePath));
        }

        /// <summary>
        /// File Transfer failed.
        /// </summary>
        /// <param name="sender">The sender of the event.</param>
        /// <param name="ex">Event data.</param>
        private void FileFailedCallback(object sender, TransferEventArgs ex)
        {
            this.Log.Info(
                string.Format(
                    "Transfer Failed {0} -> {1}.",
                    ex.Source,
                    ((Microsoft.Azure.Storage.File.CloudFile)ex.Destination).Uri.AbsolutePath));
        }

        /// <summary>
        /// File Transfer Skipped.
        /// </summary>
        /// <param name="sender">The sender of the event.</param>
        /// <param name="ex">Event data.</param>
        private void FileSkippedCallback(object sender, TransferEventArgs ex)
        {
            this.Log.Info(
                string.Format(
                    "Transfer Skipped {0} -> {1}.",
                    ex.Source,
                    ((Microsoft.Azure.Storage.File.CloudFile)ex.Destination).Uri.AbsolutePath));
        }
    }
}
