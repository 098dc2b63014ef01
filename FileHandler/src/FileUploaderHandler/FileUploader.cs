/*
 * Reads a local file, base64-encodes it into a multipart form with company, random message id,
 * file name and size fields, posts the form to Host, and returns whether the JSON reply reports
 * success. Set Host, Company and File before calling SendFile.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace FileUploaderHandler
{
    public class FileUploader
    {
        // Static HttpClient instance for efficient resource utilization
        private static readonly HttpClient client = new HttpClient();

        public string Host { get; set; }
        public string Company { get; set; }
        public string FileName { get; set; }
        public string File { get; set; }

        public async Task<bool> SendFile()
        {
            bool success = false;
            try
            {
                // The whole file is loaded into memory; a bad path throws here and ends in the
                // catch.
                byte[] fileBytes = System.IO.File.ReadAllBytes(File);

                using (var content = new MultipartFormDataContent())
                {
                    var parameters = new List<KeyValuePair<string, string>>
                    {
                        new KeyValuePair<string, string>("company", Company),
                        new KeyValuePair<string, string>("msgId", new Random().Next().ToString()),
                        new KeyValuePair<string, string>("fileName", System.IO.Path.GetFileName(File)),
                        new KeyValuePair<string, string>("filesize", fileBytes.Length.ToString()),
                        new KeyValuePair<string, string>("file", Convert.ToBase64String(fileBytes))
                    };

                    foreach (var item in parameters)
                    {
                        // Each value becomes a text part named by its key, so the file travels as
                        // base64 text.
                        content.Add(new StringContent(item.Value), item.Key);
                    }

                    var response = await client.PostAsync(Host, content);
                    // The HTTP status is not checked; the body is parsed whatever it is.
                    var parsedJson = JsonConvert.DeserializeObject<Newtonsoft.Json.Linq.JToken>(response.Content.ReadAsStringAsync().Result);
                    if ((bool)parsedJson["success"])
                    {
                        success = true;
                    }
                }
            }
            catch (Exception)
            {
            }

            // Any exception leaves this false, so false covers both failed and rejected uploads.
            return success;
        }
    }
}
