/*
 * Finds every subfolder whose path contains "-pc" under the comma-separated roots in the
 * UnzipPointClouds setting, and in each one not holding a ~pause.txt takes each .zip archive in
 * turn. An archive is claimed by renaming it with a random suffix, extracted under a local folder
 * named by that suffix, and its extracted tree is uploaded recursively to an Azure file share
 * directory worked out from the folder path. The archive moves to ~Completed only when the upload
 * ran to completion with no failed or skipped files, otherwise to ~Failed, both under its original
 * name. The whole scan runs inside an Impersonator scope, and the transfer callbacks log each
 * file's outcome.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Microsoft.Azure.Storage;
using System.Diagnostics.Contracts;
using Microsoft.Azure.Storage.File;
using System.Configuration;
using Microsoft.Azure.Storage.DataMovement;
using System.Threading.Tasks;
using Microsoft.Azure.Storage.Auth;
using Microsoft.Azure.Storage.Blob;
using Ionic.Zip;
using Tasks.Base;
using Tools.Network;

namespace Unzipper.Tasks
{
    // Unzips to a local folder and then uploads to the Azure file share
    public class UnzipPointClouds : TaskBase
    { 
        public UnzipPointClouds(Trigger trigger, FileInfo logFile) : base(
            "Process the unzipper queue", "Performs processing of the unzipper queue.", trigger, logFile)
        {
            this.Log.Info("Process the unzipping of pointclouds");
            this.Log.Debug(string.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }

        public override void Execute()
        {
            this.Log.Info("Processing the unzipping of pointclouds");

            // The impersonated logon covers enumeration, extraction, upload and cleanup alike, and
            // is disposed when the using block ends.
            using (new Impersonator("cloudstore01", "AZURE", "<password>",
                 LogonType.LOGON32_LOGON_NEW_CREDENTIALS, LogonProvider.LOGON32_PROVIDER_WINNT50))
            {

                // Process for azure only
                string workingFolder = ConfigurationManager.AppSettings["UnzipPointClouds"];
                // No trimming is done, so a setting such as "D:\a, E:\b" gives a second root that
                // starts with a space.
                string[] drives = workingFolder.Split(',');

                List<string> listFolders = new List<string>();
                foreach(string drive in drives)
                {
                    // The test is against the full lowercased path, not just the last folder name,
                    // so a root whose own path contains "-pc" matches all of its subfolders.
                    listFolders.AddRange(Directory.EnumerateDirectories(drive).Where(x => x.ToLower().Contains("-pc")).ToList());
                }


                foreach (string folder in listFolders)
                {
                    this.Log.Info("Scanning folder " + folder);

                    // Check if the upload is paused etc
                    if (File.Exists(folder + "\\~pause.txt") == false)
                    {
                        // Unzip each archive to a local folder and then upload it
                        foreach (string file in Directory.EnumerateFiles(folder, "*.zip").Select(Path.GetFileName))
                        {
                            // Characters 1 to 6 of a new GUID string, so "3f2a9c41-..." gives
                            // ".f2a9c4"; the same suffix names the archive's own unzip folder,
                            // keeping each archive's extraction apart.
                            string extension = "." + Guid.NewGuid().ToString().Substring(1, 6);
                            // The ".zip" extension is dropped, e.g. "acme~site.zip" becomes
                            // "acme~site.f2a9c4", so the claimed archive no longer matches "*.zip"
                            // on later scans.
                            string sourceFile = Path.GetFileNameWithoutExtension(file) + extension;
                            // An archive that vanished after enumeration is skipped here rather
                            // than making the move throw.
                            if (File.Exists(folder + "\\" + file))
                            {
                                File.Move(folder + "\\" + file, folder + "\\" + sourceFile);
                                if (File.Exists(folder + "\\" + sourceFile))
                                {
                                    // Start timing the process
                                    Stopwatch stopWatch = new Stopwatch();
                                    stopWatch.Start();

                                    Log.Info("Unzipping pointcloud file " + folder + "\\" + file);

                                    // With LocalUnzip "C:\tmp" and suffix ".f2a9c4" this gives
                                    // "C:\tmp\.f2a9c4\"; the cleanup below deletes this whole
                                    // folder.
                                    string unzipFolder = ConfigurationManager.AppSettings["LocalUnzip"] + "\\" + extension + "\\";
                                    // The text before the first "~" in the archive name, so
                                    // "acme~site.zip" gives "acme"; a name without "~" yields the
                                    // whole name, ".zip" included.
                                    string company = file.Split('~').First();
                                    string projectName = folder.Split('\\').Last();

                                    // A corrupt archive or a faulted upload throws here: the
                                    // archive goes to ~Failed below and the run goes on.
                                    Task<TransferStatus> status = null;
                                    try
                                    {
                                        using (ZipFile zip = ZipFile.Read(folder + "\\" + sourceFile))
                                        {
                                            // The trailing separator makes the prefix check below
                                            // match whole folder names only, so "acme2" does not pass
                                            // as being inside "acme".
                                            string extractFolder = Path.GetFullPath(unzipFolder + company).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                                            // Each entry is checked on its own, so one rejected
                                            // entry does not stop the rest of the archive from
                                            // extracting.
                                            foreach (ZipEntry entry in zip)
                                            {
                                                // GetFullPath resolves ".." segments, so an entry
                                                // named "../x.txt" lands beside the company folder,
                                                // fails the prefix test and is skipped.
                                                string entryPath = Path.GetFullPath(Path.Combine(extractFolder, entry.FileName));
                                                if (!entryPath.StartsWith(extractFolder, StringComparison.OrdinalIgnoreCase))
                                                {
                                                    Log.Info("Skipping archive entry outside the unzip folder: " + entry.FileName);
                                                    continue;
                                                }
                                                // The entry keeps its relative path under the
                                                // company folder, and a file already there is
                                                // replaced without prompting.
                                                entry.Extract(unzipFolder + company, ExtractExistingFileAction.OverwriteSilently);
                                            }
                                        }

                                        Log.Info("Start AZcopy code");


                                        // Uploads  all the files in the directory to the Azure file
                                        // retrieve Storage account from the app settings.
                                        string storageName = ConfigurationManager.AppSettings["StorageName"];
                                        string storageKey = ConfigurationManager.AppSettings["StorageKey"];
                                        StorageCredentials creds = new StorageCredentials(storageName, storageKey);
                                        // Only blob and file endpoints are given; the queue and
                                        // table endpoints stay null, and only the file client is
                                        // used here.
                                        CloudStorageAccount storageAccount = new CloudStorageAccount(creds, new Uri(ConfigurationManager.AppSettings["BlobEndpoint"]), null, null, new Uri(ConfigurationManager.AppSettings["FileEndpoint"]));

                                        // Create the file client.
                                        CloudFileClient fileClient = storageAccount.CreateCloudFileClient();

                                        // Remove the filepath from the folder to calculate the sharename etc - target the cloud first
                                        // assumes the root and the store name are the same
                                        string shareFolder = folder.ToLower().Replace(ConfigurationManager.AppSettings["FileShareRoot"], "").Replace('/', '\\');
                                        // The first segment names the share, "share1" in the
                                        // example above.
                                        string shareName = shareFolder.Split('\\').FirstOrDefault();
                                        // The rest of the path plus a trailing separator,
                                        // "proj-pc\" in the example, under which the company
                                        // folder is created.
                                        string pathName = shareFolder.Replace(shareName + "\\", "") + "\\";
                                        CloudFileShare share = fileClient.GetShareReference(shareName);
                                        CloudFileDirectory rootDir = share.GetRootDirectoryReference();
                                        CloudFileDirectory dir = rootDir.GetDirectoryReference(pathName + company);   

                                        // Upload folder
                                        UploadDirectoryOptions options = new UploadDirectoryOptions() { Recursive = true };
                                        // This is a process-wide TransferManager setting, so it
                                        // also applies to any other transfer running in the same
                                        // process.
                                        TransferManager.Configurations.ParallelOperations = 64;
                                        DirectoryTransferContext context = new DirectoryTransferContext();
                                        context.FileTransferred += FileTransferredCallback;
                                        context.FileFailed += FileFailedCallback;
                                        context.FileSkipped += FileSkippedCallback;
                                        context.ShouldOverwriteCallbackAsync += ShouldOverwriteCallback;
                                        status = TransferManager.UploadDirectoryAsync(unzipFolder + company, dir, options, context);
                                        // A faulted transfer makes Wait throw; status is already
                                        // assigned by then, so the cleanup below sees a task that
                                        // did not run to completion.
                                        status.Wait();

                                        Log.Info("Transferred files: " + status.Result.NumberOfFilesTransferred.ToString());
                                        Log.Info("Failed files: " + status.Result.NumberOfFilesFailed.ToString());
                                        Log.Info("Skipped files: " + status.Result.NumberOfFilesSkipped.ToString());

                                        Log.Info("Finished AZcopy code");
                                    }
                                    catch (Exception ex)
                                    {
                                        this.Log.Error("Failed processing of file " + folder + "\\" + file, ex);
                                    }

                                    // Cleanup - delete the files from the unzip folder
                                    if (status != null && status.Status == TaskStatus.RanToCompletion && status.Result.NumberOfFilesFailed == 0 & status.Result.NumberOfFilesSkipped == 0)
                                    {
                                        Directory.Delete(unzipFolder, true);
                                        Directory.CreateDirectory(folder + "\\~Completed");
                                        // A same-named archive from an earlier run is removed
                                        // first, since File.Move throws when the destination
                                        // exists.
                                        if (File.Exists(folder + "\\~Completed\\" + file)) File.Delete(folder + "\\~Completed\\" + file);
                                        // The archive gets its original name back, the random
                                        // suffix being dropped.
                                        File.Move(folder + "\\" + sourceFile, folder + "\\~Completed\\" + file);
                                    }
                                    else
                                    {
                                        // Move the file to a failed location
                                        Directory.CreateDirectory(folder + "\\~Failed");
                                        // As in the completed branch, an older copy is removed so
                                        // the move does not throw.
                                        if (File.Exists(folder + "\\~Failed\\" + file)) File.Delete(folder + "\\~Failed\\" + file);
                                        File.Move(folder + "\\" + sourceFile, folder + "\\~Failed\\" + file);
                                        // A corrupt archive leaves status null and a faulted upload
                                        // was logged by the catch above; per-file failures and
                                        // skips have no Exception.
                                        if (status != null && status.Exception != null) Log.Info(status.Exception.InnerException);
                                    }

                                    // Debugging code
                                    stopWatch.Stop();
                                    // The time covers extraction, upload and cleanup of this one
                                    // archive.
                                    this.Log.Info("Time taken " + stopWatch.Elapsed.ToString());
                                    this.Log.Info("Completed processing of file " + folder + "\\" + file);
                                }
                            }
                        }
                    }
                }
            }

            this.Log.Info("Finished unzipping the pointclouds");

            


        }

        /// <summary>
        /// Returning true for every file makes each existing destination file be replaced, so a
        /// re-uploaded archive overwrites what a previous run left in the share.
        /// </summary>
        private async Task<bool> ShouldOverwriteCallback(
            object source, object dest)
        {
            return true;
        }

        private void FileTransferredCallback(object sender, TransferEventArgs e)
        {
            // The destination is cast to CloudFile because every transfer here targets a file
            // share directory.
            this.Log.Info(string.Format("Transfer Succeeded {0} -> {1}.", e.Source, ((CloudFile)e.Destination).Uri.AbsolutePath));
        }
        private void FileFailedCallback(object sender, TransferEventArgs e)
        {
            this.Log.Info(string.Format("Transfer Failed {0} -> {1}.", e.Source, ((CloudFile)e.Destination).Uri.AbsolutePath));
        }
        private void FileSkippedCallback(object sender, TransferEventArgs e)
        {
            this.Log.Info(string.Format("Transfer Skipped {0} -> {1}.", e.Source, ((CloudFile)e.Destination).Uri.AbsolutePath));
        }


    }
}
