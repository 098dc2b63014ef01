using System;
using System.Runtime.InteropServices;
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
    // Uploads the converted pointclouds to blob storage
    public class PointCloudsUploader : TaskBase
    {
        /// <summary>
        /// Construction only logs; all work happens in Execute, which runs under the impersonated
        /// network credentials.
        /// </summary>
        public PointCloudsUploader(Trigger trigger, FileInfo logFile) : base(
            "Process the uploading of pointclouds", "Performs the uploading of pointclouds.", trigger, logFile)
        {
            this.Log.Info("Process the uploading of pointclouds");
            this.Log.Debug(string.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }
        public override void Execute()
        {
            this.Log.Info("Processing the unzipping of pointclouds");

            // The impersonation scope covers every share access below, so enumerating and moving
            // files on the UNC paths must stay inside this using block.
            using (new Impersonator("cloudstore01", "AZURE", "<password>",
                 LogonType.LOGON32_LOGON_NEW_CREDENTIALS, LogonProvider.LOGON32_PROVIDER_WINNT50))
            {


                string uploadFolder = ConfigurationManager.AppSettings["UploadPointClouds"];



                // Create stopwatch timer
                Stopwatch stopWatch = new Stopwatch();
                stopWatch.Start();


                // Retrieve storage account from the app settings
                // Used to read account name and key
                string storageName = ConfigurationManager.AppSettings["StorageName"];
                string storageKey = ConfigurationManager.AppSettings["StorageKey"];
                StorageCredentials creds = new StorageCredentials(storageName, storageKey);
                CloudStorageAccount storageAccount = new CloudStorageAccount(creds, new Uri(ConfigurationManager.AppSettings["BlobEndpoint"]), null, null, new Uri(ConfigurationManager.AppSettings["FileEndpoint"]));

                // Create the blob client.
                CloudBlobClient blobClient = storageAccount.CreateCloudBlobClient();


                // Create Container string if not exists
                string company = ConfigurationManager.AppSettings["Company"].ToLower();
                // The container name is the lower-cased company setting plus "-pc", so blob
                // container naming rules apply to that setting.
                CloudBlobContainer container = blobClient.GetContainerReference(company + "-pc");
                container.CreateIfNotExists();


                // Each child of the upload folder is a project; only its potree subfolder is read.
                foreach (string targetFolder in Directory.EnumerateDirectories(uploadFolder))
                {
                    // code to upload Folder
                    string projectFolder = targetFolder.Split('\\').LastOrDefault();
                    string potreeFolder = targetFolder + "\\potree\\";
                    if (Directory.Exists(potreeFolder))
                    {
                        // loop through the runfolders in the potree folder to copy the folder to the cloud
                        foreach (string runFolder in Directory.EnumerateDirectories(potreeFolder))
                        {
                            // copy the potree files first to the new folder path
                            if (CheckMarkerFile(runFolder))
                            {
                                // Stripping the potree path leaves just the run folder name, which
                                // becomes the top-level blob directory.
                                string runFolderName = runFolder.Replace(potreeFolder, "").TrimStart('/');


                                // Copy the potree version to the cloud, overwriting similar files
                                CloudBlobDirectory cloudDirectory = container.GetDirectoryReference(runFolderName);
                                // Top-level files go first, each deleted after upload (the
                                // marker renamed with a ".~" suffix), so a rerun skips what is
                                // done.
                                UploadFiles(runFolder, cloudDirectory);


                                // Copy the libs folder
                                string libsFolder = runFolder + "\\libs";
                                if (Directory.Exists(libsFolder))
                                {
                                    CloudBlobDirectory cloudLibsDirectory = cloudDirectory.GetDirectoryReference("libs");
                                    UploadFiles(libsFolder, cloudLibsDirectory);
                                    // UploadFiles sends the loose files and UploadDirectory sends
                                    // the subfolders; both are needed to cover the whole libs
                                    // tree.
                                    UploadDirectory(libsFolder, cloudLibsDirectory);
                                    // The folder is removed only when no files remain anywhere
                                    // under it, so anything that failed to upload stays for the
                                    // next run.
                                    DeleteEmptyDirectories(libsFolder);
                                }


                                // Copy the pointclouds folder
                                string pointCloudsFolder = runFolder + "\\pointclouds";
                                if (Directory.Exists(pointCloudsFolder))
                                {
                                    // Only index and index\data\r are uploaded from the
                                    // pointclouds folder; other subfolders are left on disk and
                                    // keep the folder from being deleted.
                                    CloudBlobDirectory cloudPointCloudsIndexDirectory = cloudDirectory.GetDirectoryReference("pointclouds\\index");
                                    UploadFiles(pointCloudsFolder + "\\index", cloudPointCloudsIndexDirectory);
                                    CloudBlobDirectory cloudPointCloudsDirectory = cloudDirectory.GetDirectoryReference("pointclouds\\index\\data\\r");
                                    UploadFiles(pointCloudsFolder + "\\index\\data\\r", cloudPointCloudsDirectory);
                                    UploadDirectory(pointCloudsFolder + "\\index\\data\\r", cloudPointCloudsDirectory);
                                    DeleteEmptyDirectories(pointCloudsFolder);
                                }

                            }

                        }
                    }

                    // The stopwatch is stopped inside the project loop, so from the second project
                    // on, the logged time stops growing.
                    stopWatch.Stop();
                    this.Log.Info("Total Time taken " + stopWatch.Elapsed.ToString());
                }

                this.Log.Info("Finished uploading of pointclouds");
            }
        }

        /// <summary>
        /// A run folder is ready only once a top-level file matching convertcomplete.mrk.* exists;
        /// any suffix after the last dot is accepted.
        /// </summary>
        public bool CheckMarkerFile(string runFolder)
        {
            string[] files = Directory.EnumerateFiles(runFolder, "convertcomplete.mrk.*", SearchOption.TopDirectoryOnly).ToArray<string>();
            return (files.Count() > 0);
        }

        /// <summary>
        /// The count is recursive, so empty subfolders alone do not block deletion.
        /// </summary>
        public void DeleteEmptyDirectories(string directory)
        {
            int filecount = Directory.EnumerateFiles(directory, "*", SearchOption.AllDirectories).Count();
            if (filecount == 0) Directory.Delete(directory, true);
        }

        /// <summary>
        /// Uploads each immediate subfolder recursively; files sitting directly in the given folder
        /// are not handled here.
        /// </summary>
        private void UploadDirectory(string potreeFolder, CloudBlobDirectory directory)
        {

            if (Directory.Exists(potreeFolder))
            {
                foreach (string folder in Directory.EnumerateDirectories(potreeFolder))
                {
                    // rename the folder to make sure the start of the folder has been uploaded
                    string folderName = folder.Split('\\', '/').LastOrDefault();
                    // Folders whose name already contains "~" were sent by an earlier pass and
                    // are skipped.
                    if (!folderName.Contains("~"))
                    {
                        if (Directory.Exists(folder))
                        {
                            // Gives a suffix like "~1b2c3d": six characters taken after the first
                            // hex digit of a new GUID.
                            string extension = "~" + Guid.NewGuid().ToString().Substring(1, 6);
                            string sentFolder = folder + extension;
                            if (Directory.Exists(folder))
                            {
                                // The folder is uploaded under its own name and renamed only once
                                // all of it was sent, so a failed or interrupted upload is sent again.
                                if (Directory.Exists(folder))
                                {
                                    CloudBlobDirectory cloudDirectory = directory.GetDirectoryReference(folderName);
                                    if (Directory.Exists(folder))
                                    {
                                        Log.Info("Uploading folder " + folder);
                                        // Upload folder to blob
                                        UploadDirectoryOptions options = new UploadDirectoryOptions() { Recursive = true };
                                        // This is a process-wide TransferManager setting, so it
                                        // also affects the other job if both run in the same
                                        // process.
                                        TransferManager.Configurations.ParallelOperations = 64;
                                        DirectoryTransferContext context = new DirectoryTransferContext();
                                        context.FileTransferred += FileTransferredCallback;
                                        context.FileFailed += FileFailedCallback;
                                        context.FileSkipped += FileSkippedCallback;
                                        context.ShouldOverwriteCallbackAsync += ShouldOverwriteCallback;

                                        Task<TransferStatus> status = TransferManager.UploadDirectoryAsync(folder, cloudDirectory, options, context);
                                        status.Wait();
                                        // The local copy is renamed and deleted only when nothing
                                        // failed or was skipped; a "~" folder left by a delete that
                                        // failed is skipped by later passes.
                                        if (status.Result.NumberOfFilesFailed == 0 & status.Result.NumberOfFilesSkipped == 0)
                                        {
                                            Directory.Move(folder, sentFolder);
                                            Directory.Delete(sentFolder, true);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Uploads only the top-level files of the folder, one at a time, each under its original
        /// name.
        /// </summary>
        private void UploadFiles(string potreeFolder, CloudBlobDirectory directory)
        {

            if (Directory.Exists(potreeFolder))
            {
                foreach (string file in Directory.EnumerateFiles(potreeFolder, "*.*"))
                {
                    // rename the file to make sure the start of the file has been uploaded
                    Log.Info("Uploading file " + file);

                    // Files with ".~" in their path are treated as already sent. The check
                    // covers the full path, so a ".~" in a parent folder name also skips every
                    // file.
                    if (!file.Contains(".~"))
                    {
                        string extension = ".~" + Guid.NewGuid().ToString().Substring(1, 6);
                        string sourceFile = Path.GetFileName(file) + extension;
                        string targetFile = Path.GetFileName(file);

                        if (File.Exists(file))
                        {
                            // upload the file to blob
                            CloudBlockBlob cloudBlockBlob = directory.GetBlockBlobReference(targetFile);
                            UploadFile(file, cloudBlockBlob);
                        }

                        // Only the sent marker is left (UploadFile deletes the rest) and is renamed; a
                        // failed or interrupted upload leaves the file as it was for the next pass.
                        if (File.Exists(file)) File.Move(file, potreeFolder + "\\" + sourceFile);
                    }
                }
            }
        }

        /// <summary>
        /// Blocks until the single transfer finishes; a failed transfer surfaces as an exception
        /// from Wait.
        /// </summary>
        private void UploadFile(string file, CloudBlockBlob cloudBlockBlob)
        {
            Stopwatch stopWatch = new Stopwatch();
            stopWatch.Start();


            // Upload the file
            SingleTransferContext context = new SingleTransferContext();
            context.FileTransferred += FileTransferredCallback;
            context.FileFailed += FileFailedCallback;
            context.FileSkipped += FileSkippedCallback;
            context.ShouldOverwriteCallbackAsync += ShouldOverwriteCallback;

            Task status = TransferManager.UploadAsync(file, cloudBlockBlob, new UploadOptions(), context);
            status.Wait();

            // Cleanup - delete the uploaded file, keeping the marker file
            if (!file.Contains("convertcomplete.mrk")) File.Delete(file);


            stopWatch.Stop();
        }


        private async Task<bool> ShouldOverwriteCallback(
            object source, object dest)
        {
            // Always overwrites, so re-uploading a run replaces its existing blobs.
            return true;
        }

        private void FileTransferredCallback(object sender, TransferEventArgs e)
        {
        }
        private void FileFailedCallback(object sender, TransferEventArgs e)
        {
        }
        private void FileSkippedCallback(object sender, TransferEventArgs e)
        {
        }


    }
}
