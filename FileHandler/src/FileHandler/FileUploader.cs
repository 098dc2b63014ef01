/*
 * Sends one file on disk to the Host address as a multipart form post and returns whether the
 * server's JSON answer reports success. All fields go as text parts: company, a random message id,
 * the file name without its folder, the byte count and the contents in Base64. Every thrown
 * exception, such as a missing file, a network error or unreadable JSON, is caught and turns into
 * false.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Security.Cryptography;

namespace FileHandler
{
    public class FileUploader
    {
        /// <summary>
        /// Static, so every uploader sends through the same client and its connection pool.
        /// </summary>
        private static readonly HttpClient client = new HttpClient();

        public string Host{ get; set; }
        public string Company{ get; set; }
        public string FileName { get; set; }
        public string File { get; set; }

        public async Task<bool> SendFile()
        {
            bool success = false;
            try
            {
                // The whole file is held in memory, then again as Base64 text about a third
                // larger.
                var fileBytes = System.IO.File.ReadAllBytes(File);
                using(var content = new MultipartFormDataContent())
                {
                    KeyValuePair<string, string>[] values = 
                        {
                        new KeyValuePair<string, string>("company", Company), 
                        new KeyValuePair<string, string>("msgId", new Random().Next().ToString()),
                        new KeyValuePair<string, string>("fileName", Path.GetFileName(File)), 
                        new KeyValuePair<string, string>("filesize", fileBytes.Length.ToString()),
                        new KeyValuePair<string, string>("file", Convert.ToBase64String(fileBytes))                    
                    };

                    // Each pair becomes a form part named by its key, in array order.
                    foreach(var keyValuePair in values)
                    {
                        content.Add(new StringContent(keyValuePair.Value), keyValuePair.Key);
                    }
                    var response = await client.PostAsync(this.Host, content);
                    // Not awaited; Result below waits for the text synchronously.
                    var responseBody = response.Content.ReadAsStringAsync();            
                    JToken parsedJson = JsonConvert.DeserializeObject<JToken>(responseBody.Result);
                    // The reply must hold a "success" field that reads as true, the boolean or the
                    // text. If the field is absent, the index gives null, which throws and leads to false.
                    if ((bool)parsedJson["success"]) success = true;
                }

            }
            catch(Exception)
            {
                return success;
            }

            return success;
        }
    }
}
