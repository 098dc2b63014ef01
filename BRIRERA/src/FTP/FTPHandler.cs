/*
 * Reads from and writes to an FTP server through the framework's FtpWebRequest. Every call goes
 * through Create, which builds the URI from the host and the path and attaches the shared
 * credentials in binary mode. Request sends it and returns the response. FileCount counts the
 * names in a directory listing. FileExists treats a "file unavailable" reply as absence. Upload
 * streams a local file up and then reads the reply.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;

namespace FTP
{
    /// <summary>
    /// The FTP server's files, over the framework's FTP client. Paths are the server's, after the
    /// host: ftp://server + path.
    /// </summary>
    public class FTPHandler
    {
        private readonly string _server;
        private readonly NetworkCredential _credentials;

        public FTPHandler(string server, string username, string password)
        {
            _server = server;
            _credentials = new NetworkCredential(username, password);
        }

        /// <summary>The number of entries in the server folder.</summary>
        public long FileCount(string folder)
        {
            using (var response = Request(folder, WebRequestMethods.Ftp.ListDirectory))
            using (var reader = new StreamReader(response.GetResponseStream()))
            {
                // Blank pieces are dropped, so "a.txt\r\nb.txt\r\n" counts as 2 and an empty
                // listing as 0.
                return reader.ReadToEnd().Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries).Count();
            }
        }

        public bool FileExists(string path)
        {
            try
            {
                using (Request(path, WebRequestMethods.Ftp.GetFileSize))
                {
                    return true;
                }
            }
            catch (WebException e)
            {
                // Only a reply with that status means "missing". An error that carries no FTP
                // response, such as a failed connection, gives null here and is rethrown.
                if ((e.Response as FtpWebResponse)?.StatusCode != FtpStatusCode.ActionNotTakenFileUnavailable)
                {
                    throw;
                }
                return false;
            }
        }

        public void Upload(string remotePath, string localPath)
        {
            var request = Create(remotePath, WebRequestMethods.Ftp.UploadFile);
            using (var file = File.OpenRead(localPath))
            using (var upload = request.GetRequestStream())
            {
                file.CopyTo(upload);
            }
            // The server's reply to the upload is fetched only after the upload stream is closed,
            // so a rejected transfer surfaces here as a WebException.
            using (request.GetResponse()) { }
        }

        private FtpWebResponse Request(string path, string method)
        {
            return (FtpWebResponse)Create(path, method).GetResponse();
        }

        private FtpWebRequest Create(string path, string method)
        {
            var request = (FtpWebRequest)WebRequest.Create(new Uri("ftp://" + _server + "/" + path.TrimStart('/')));
            request.Method = method;
            request.Credentials = _credentials;
            request.UseBinary = true;
            return request;
        }
    }
}
