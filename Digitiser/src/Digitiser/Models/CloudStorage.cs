using System;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Threading.Tasks;
using Microsoft.Azure.Storage;
using Microsoft.Azure.Storage.Auth;
using Microsoft.Azure.Storage.DataMovement;
using Microsoft.Azure.Storage.File;

namespace Digitiser.Models
{
    /// <summary>
    /// The Azure file share named by Share, in the storage account of the StorageName and StorageKey
    /// settings at the FileEndpoint setting's address (as Unzipper's uploads reach it). Remote
    /// paths are folders and file names joined with backslashes or slashes. Each CopyFile sets
    /// Success, LogMessage, Error (its InnerException the cause of a failed transfer) and Elapsed.
    /// </summary>
    public class CloudStorage
    {
        public string Share { get; set; }
        public bool Success { get; private set; }
        public string LogMessage { get; private set; }
        public Exception Error { get; private set; }
        public TimeSpan Elapsed { get; private set; }

        /// <summary>Uploads the local file into the folder of the share, creating each level of it.</summary>
        public void CopyFile(string file, string folder)
        {
            Stopwatch stopwatch = Stopwatch.StartNew();
            try
            {
                CloudFileDirectory directory = Root();
                directory.Share.CreateIfNotExists();
                foreach (string part in Parts(folder))
                {
                    directory = directory.GetDirectoryReference(part);
                    directory.CreateIfNotExists();
                }
                CloudFile cloudFile = directory.GetFileReference(Path.GetFileName(file));
                SingleTransferContext context = new SingleTransferContext { ShouldOverwriteCallbackAsync = (source, dest) => Task.FromResult(true) };
                TransferManager.UploadAsync(file, cloudFile, new UploadOptions(), context).Wait();
                Success = true;
                LogMessage = string.Format("Transfer Succeeded {0} -> {1}.", file, cloudFile.Uri.AbsolutePath);
            }
            catch (Exception error)
            {
                Success = false;
                LogMessage = string.Format("Transfer Failed {0} -> {1}.", file, folder);
                Error = new Exception(LogMessage, error);
            }
            Elapsed = stopwatch.Elapsed;
        }

        /// <summary>The remote file's length, or -1 when it does not exist.</summary>
        public long GetFileLength(string path)
        {
            CloudFile cloudFile = FileReference(path);
            if (!cloudFile.Exists())
            {
                return -1;
            }
            return cloudFile.Properties.Length;
        }

        /// <summary>The remote file's hash by the rule of DAL's GetFileHashCode, or -1 when it does not exist.</summary>
        public int GetFileHashCode(string path)
        {
            CloudFile cloudFile = FileReference(path);
            if (!cloudFile.Exists())
            {
                return -1;
            }
            using (MemoryStream stream = new MemoryStream())
            using (MD5 md5 = MD5.Create())
            {
                cloudFile.DownloadToStream(stream);
                stream.Position = 0;
                return BitConverter.ToInt32(md5.ComputeHash(stream), 0);
            }
        }

        private CloudFileDirectory Root()
        {
            StorageCredentials credentials = new StorageCredentials(ConfigurationManager.AppSettings["StorageName"], ConfigurationManager.AppSettings["StorageKey"]);
            CloudStorageAccount account = new CloudStorageAccount(credentials, null, null, null, new Uri(ConfigurationManager.AppSettings["FileEndpoint"]));
            return account.CreateCloudFileClient().GetShareReference(Share.ToLower()).GetRootDirectoryReference();
        }

        private CloudFile FileReference(string path)
        {
            string[] parts = Parts(path);
            CloudFileDirectory directory = parts.Take(parts.Length - 1).Aggregate(Root(), (parent, part) => parent.GetDirectoryReference(part));
            return directory.GetFileReference(parts.Last());
        }

        private static string[] Parts(string path)
        {
            return path.Split(new[] { '\\', '/' }, StringSplitOptions.RemoveEmptyEntries);
        }
    }
}
