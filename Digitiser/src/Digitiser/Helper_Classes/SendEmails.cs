/*
 * Turns one record into a queued e-mail: each property of the record's JSON becomes an
 * HTML-encoded table row, KPortal supplies recipients, and the message is serialised as JSON into
 * a uniquely named file in the message queue folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Digitiser.Helper_Classes
{
    public static class SendEmails
    {
        /// <summary>
        /// Queues an alert e-mail for the record in the message queue (an .email file, as ReportGenerator's
        /// EmailReport queues one) to the company's SENDEMAILTO recipients, its body the record's fields.
        /// </summary>
        public static void SendAlertEmail(Dictionary<string, object> data)
        {
            string company = data["company"].ToString();
            // Built lazily when string.Concat runs; encoding shows a value such as "a<b" as text,
            // and data["json"] must be a JObject or the cast throws.
            var rows = ((JObject)data["json"]).Properties().Select(x => "<tr><td>" + WebUtility.HtmlEncode(x.Name) + "</td><td>" + WebUtility.HtmlEncode(x.Value.ToString()) + "</td></tr>");
            var email = new
            {
                EmailId = Guid.NewGuid().ToString(),
                IsBodyHtml = true,
                Sender = "digitiser.alert@reports.example",
                Recipients = KPortal.GetConfigSetting(company, "SENDEMAILTO") ?? "",
                CCRecipients = "",
                BCCRecipients = "",
                Subject = data["featclass"] + " alert: " + data["foid"] + " (" + company + ")",
                Body = "<table>" + string.Concat(rows) + "</table>",
                Attachments = ""
            };

            string queue = QueueLocations.Locations.MessageQueue;
            Directory.CreateDirectory(queue);
            // The queue path is joined with no separator, so MessageQueue must end with one; the
            // GUID slice keeps files made in the same millisecond apart.
            string file = queue + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + " - " + Guid.NewGuid().ToString().Substring(1, 6) + ".email";
            File.AppendAllText(file, JsonConvert.SerializeObject(email));
        }
    }
}
