using log4net;
using System;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Azure.Storage;
using Microsoft.Azure.Storage.Auth;
using Microsoft.Azure.Storage.DataMovement;
using Microsoft.Azure.Storage.File;
using Tasks.Base;
using Tools.Network;

namespace Unzipper.Tasks
{
    /// <summary>
    /// Uploads each folder's potree output under the configured folder on an Azure file share, into
    /// a ztest-pc subfolder named after the source folder.
    /// </summary>
    public class PointCloudsFileStorageUploader : TaskBase
    {
        public PointCloudsFileStorageUploader(Trigger trigger, FileInfo logFile)
            : base("Process the uploading of pointclouds", "Performs the uploading of pointclouds.", trigger, logFile)
        {
            Log.Info("Process the uploading of pointclouds");
            Log.Debug($"Parameter 'trigger' is '{trigger}'");
        }

        public override void Execute()
        {
            Log.Info("Processing the unzipping of pointclouds");

            using (new Impersonator("serviceuser", "AZURE", "<password>", LogonType.LOGON32_LOGON_NEW_CREDENTIALS, LogonProvider.LOGON32_PROVIDER_WINNT50))
            {


                var sourceFolder = ConfigurationManager.AppSettings["UploadPointClouds"];


                var sw = new Stopwatch();
                sw.Start();
                var accountName = ConfigurationManager.AppSettings["StorageName"];
                var accountKey = ConfigurationManager.AppSettings["StorageKey"];
                var storageCredentials = new StorageCredentials(accountName, accountKey);
                // The BlobEndpoint and FileEndpoint settings give the account's endpoints.
                var cloudStorageAccount = new CloudStorageAccount(storageCredentials, new Uri(ConfigurationManager.AppSettings["BlobEndpoint"]), null, null, new Uri(ConfigurationManager.AppSettings["FileEndpoint"]));
                var fileClient = cloudStorageAccount.CreateCloudFileClient();
                var fileShareName = ConfigurationManager.AppSettings["BelroNiaShare"].ToLower();
                var pointCloudFolder = ConfigurationManager.AppSettings["BelroNiaFolder"].ToString();
                var share = fileClient.GetShareReference(fileShareName);
                var rootDir = share.GetRootDirectoryReference();
                // Cloud directories are created one level at a time: ztest-pc must exist before
                // the per folder directories beneath it are created.
                var zTestpcDirectory = rootDir.GetDirectoryReference(pointCloudFolder + "\\ztest-pc\\");
                zTestpcDirectory.CreateIfNotExists();


                foreach (var directory in Directory.EnumerateDirectories(sourceFolder))
                {
                    // Only source folders holding a potree subfolder are uploaded; all others are
                    // skipped without any log entry.
                    var potreeFolder = directory + @"\potree\";
                    if (Directory.Exists(potreeFolder))
                    {
                        // The folder name relative to sourceFolder, used as the cloud directory
                        // name; this relies on sourceFolder having no trailing separator.
                        var pc = directory.Replace(sourceFolder + Path.DirectorySeparatorChar, "");

                        var ztestpc = rootDir.GetDirectoryReference(pointCloudFolder + "\\ztest-pc\\" + pc);
                        ztestpc.CreateIfNotExists();

                        // Upload the individual potree files
                        UploadFiles(potreeFolder, ztestpc);

                        // Upload libs into libs
                        var uploadLibsReference = ztestpc.GetDirectoryReference("libs");
                        uploadLibsReference.CreateIfNotExists();
                        // Loose files in libs go up one by one, then each subfolder is moved in
                        // bulk by UploadDirectory.
                        UploadFiles(potreeFolder + @"\libs", uploadLibsReference);
                        UploadDirectory(potreeFolder + @"\libs", uploadLibsReference);


                        // upload potree files
                        CreateFolders("pointclouds\\index\\data\\r", ztestpc); // create folder structure - data/r
                        var uploadPointClouds = ztestpc.GetDirectoryReference("pointclouds\\index");
                        UploadFiles(potreeFolder + "\\pointclouds\\index", uploadPointClouds);

                        var uploadPointCloudsData = ztestpc.GetDirectoryReference("pointclouds\\index\\data\\r");
                        // potreeFolder already ends in a backslash, so no separator is added here,
                        // unlike in the libs and index paths above.
                        UploadFiles(potreeFolder + @"pointclouds\index\data\r", uploadPointCloudsData);
                        UploadDirectory(potreeFolder + @"pointclouds\index\data\r", uploadPointCloudsData);
                    }
                }

                sw.Stop();
                Log.Info("Total Time taken " + sw.Elapsed);

                Log.Info("Finished uploading of pointclouds");
            }
        }

        /// <summary>
        ///  Uploads the contents of a directory to a file store
        /// </summary>
        /// <param name="potreeFolder"></param>
        /// <param name="directory"></param>
        private void UploadDirectory(string potreeFolder, CloudFileDirectory directory)
        {
            // Each local subfolder is uploaded recursively and, once every file was sent, renamed
            // with a ~ suffix, so a later run skips it; a folder that failed is sent again.
            var fileNames = Directory.EnumerateDirectories(potreeFolder);
            foreach (var item in fileNames)
            {
                var destDir = item.Split('\\', '/').LastOrDefault();

                // Skips folders that already carry a ~ suffix from an earlier rename.
                if (destDir.Contains("~"))
                {
                    // Ignore folders with ~, since these are the used for renaming an item
                    continue;
                }

                CreateFolders(destDir, directory);

                if (Directory.Exists(item))
                {
                    // Example: the suffix is "~" plus six characters of a new GUID, so "r0"
                    // becomes something like "r0~1b2c3d".
                    var moveGUID = "~" + Guid.NewGuid().ToString().Substring(1, 6);
                    var newSourceDirectory = item + moveGUID;

                    if (Directory.Exists(item))
                    {
                        if (Directory.Exists(item))
                        {
                            var reference = directory.GetDirectoryReference(destDir);
                            reference.CreateIfNotExists();
                            if (Directory.Exists(item))
                            {
                                UploadDirectoryOptions uploadDirectoryOptions = new UploadDirectoryOptions() { Recursive = true };
                                // Sets a process wide option of TransferManager, so every later
                                // transfer in the process also uses 64 parallel operations.
                                TransferManager.Configurations.ParallelOperations = 64;


                                DirectoryTransferContext context = new DirectoryTransferContext();
                                context.FileTransferred += FileTransferredCallback;
                                context.FileFailed += FileFailedCallback;
                                context.FileSkipped += FileSkippedCallback;
                                context.ShouldOverwriteCallbackAsync = ShouldOverwriteCallback;

                                Task<TransferStatus> t = TransferManager.UploadDirectoryAsync(item, reference, uploadDirectoryOptions, context);
                                // Blocks until the directory transfer ends; a failed transfer
                                // arrives here as an AggregateException.
                                t.Wait();
                                if (t.Result.NumberOfFilesFailed == 0 & t.Result.NumberOfFilesSkipped == 0)
                                {
                                    Directory.Move(item, newSourceDirectory);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Uploads the any subfolders to the parent folder, which are build from the PDAL conversion - like: r, r0, r00, r001 etc.
        /// </summary>
        /// <param name="potreeFolder"></param>
        /// <param name="directory"></param>
        private void UploadPointCloudDirectory(string potreeFolder, CloudFileDirectory directory)
        {
            var fileNames = Directory.EnumerateDirectories(potreeFolder);
            foreach (var item in fileNames)
            {
                var destDir = item.Split('\\').LastOrDefault();
                CreateFolders(destDir, directory);

                var subDirs = Directory.EnumerateDirectories(item);
                foreach (var subDir in subDirs)
                {
                    if (subDir.Contains("~"))
                    {
                        // Ignore folders with ~, since these are the used for renaming an item
                        continue;
                    }

                    var subDest = subDir.Split('\\').LastOrDefault();
                    var moveGUID = "~" + Guid.NewGuid().ToString().Substring(1, 6);

                    if (Directory.Exists(subDir))
                    {
                        // The renamed folder stays next to the original inside item, so the ~
                        // check above skips it on a later run.
                        var destDir2 = item + "\\" + subDest + moveGUID;
                        Directory.Move(subDir, destDir2);

                        var reference = directory.GetDirectoryReference(destDir + "\\" + subDest);
                        reference.CreateIfNotExists();

                        if (Directory.Exists(destDir2))
                        {
                            UploadDirectoryOptions uploadDirectoryOptions = new UploadDirectoryOptions() { Recursive = true };
                            TransferManager.Configurations.ParallelOperations = 64;


                            DirectoryTransferContext context = new DirectoryTransferContext();
                            context.FileTransferred += FileTransferredCallback;
                            context.FileFailed += FileFailedCallback;
                            context.FileSkipped += FileSkippedCallback;
                            context.ShouldOverwriteCallbackAsync = ShouldOverwriteCallback;

                            Task<TransferStatus> t = TransferManager.UploadDirectoryAsync(destDir2, reference, uploadDirectoryOptions, context);
                            t.Wait();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Uploads each file under its original name, then renames it with a ".~" suffix, so later
        /// runs skip a file that was sent and send again one whose upload failed or was cut off.
        /// </summary>
        private void UploadFiles(string potreeFolder, CloudFileDirectory directory)
        {
            var fileNames = Directory.EnumerateFiles(potreeFolder, "*.*");
            foreach (var item in fileNames)
            {
                // Checks the whole path, so any file under a folder whose name contains ".~" is
                // skipped too.
                if (item.Contains(".~"))
                {
                    // Ignore files with ~, they are the ones already sent, these are to be ignored.
                    continue;
                }

                var moveGUID = ".~" + Guid.NewGuid().ToString().Substring(1, 6);
                var sentFileName = Path.GetFileName(item) + moveGUID;

                var cloudFileName = Path.GetFileName(item);

                // The renamed file remains locally after the upload.
                if (File.Exists(item))
                {
                    var cloudFile = directory.GetFileReference(cloudFileName);
                    UploadFile(item, cloudFile); // upload the file
                    File.Move(item, potreeFolder + "\\" + sentFileName); // rename the files to have a .~ at the end, to show that the file has been sent.
                }

            }
        }

        private void UploadFile(string file, CloudFile cloudFile)
        {
            var sw = new Stopwatch();
            sw.Start();
            // Setup the transfer context and track the upoload progress
            SingleTransferContext context = new SingleTransferContext();
            context.FileTransferred += FileTransferredCallback;
            context.FileFailed += FileFailedCallback;
            context.FileSkipped += FileSkippedCallback;
            context.ShouldOverwriteCallbackAsync = ShouldOverwriteCallback;

            Task t = TransferManager.UploadAsync(file, cloudFile, new UploadOptions(), context);
            // Waiting in sequence means only one single file upload runs at a time, whatever
            // ParallelOperations is set to.
            t.Wait();
            sw.Stop();
        }

        //ensure folder name returned exists (in case its a file structure and not a single folder)
        private void CreateFolders(string folder, CloudFileDirectory root)
        {
            // Example: "a\\b\\c" creates "a\\", then "a\\b\\", then "a\\b\\c\\", so each parent
            // exists before its child is created.
            var dirs = folder.Split('\\');
            var path = "";
            foreach (var dir in dirs)
            {
                path = path + dir + "\\";

                var directory = root.GetDirectoryReference(path);
                directory.CreateIfNotExists();
            }
        }

        /// <summary>
        /// Always allows overwriting, so a file re-uploaded under an existing name replaces the
        /// cloud copy.
        /// </summary>
        private async Task<bool> ShouldOverwriteCallback(object source, object dest)
        {

            return true;
        }

        private void FileTransferredCallback(object sender, TransferEventArgs e)
        {
            // The cast assumes every destination is a CloudFile, which holds for uploads to a file
            // share.
            Log.Info(string.Format("Transfer Succeeded {0} -> {1}.", e.Source, ((CloudFile)e.Destination).Uri.AbsolutePath));
        }

        private void FileFailedCallback(object sender, TransferEventArgs e)
        {
            Log.Info(string.Format("Transfer Failed {0} -> {1}.", e.Source, ((CloudFile)e.Destination).Uri.AbsolutePath));
        }

        private void FileSkippedCallback(object sender, TransferEventArgs e)
        {
            Log.Info(string.Format("Transfer Skipped {0} -> {1}.", e.Source, ((CloudFile)e.Destination).Uri.AbsolutePath));
        }
    }
}
