/*
 * Holds one queued e-mail as read from a JSON queue file. The queue task overwrites
 * AttachmentsFolder before the e-mail is sent.
 */
using System;

namespace Messaging.Models
{
    public class EmailMessage
    {
        /// <summary>
        /// Each string property starts as an empty string rather than null, and each instance gets
        /// a fresh GUID id. Values present in the deserialized JSON replace these defaults.
        /// </summary>
        public EmailMessage()
        {
            this.EmailId = Guid.NewGuid().ToString();
            this.IsBodyHtml = true;
            this.Sender = "";
            this.Recipients = "";
            this.CCRecipients = "";
            this.BCCRecipients = "";
            this.Subject = "";
            this.Body = "";
            this.AttachmentsFolder = "";
            this.Attachments = "";
        }
        public string EmailId { get; set; }
        public bool IsBodyHtml { get; set; }
        public string Sender { get; set; }
        public string Recipients { get; set; }
        public string CCRecipients { get; set; }
        public string BCCRecipients { get; set; }
        public string Subject { get; set; }
        public string Body { get; set; }
        public string AttachmentsFolder { get; set; }
        public string Attachments { get; set; }

    }
}
