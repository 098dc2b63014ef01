/*
 * Carries one outgoing email as the JSON written into the message queue; the constructor assigns a
 * fresh GUID id, marks the body as HTML and sets every string to empty, so unset fields serialize
 * as "" rather than null.
 */
using System;

namespace ReportGenerator.Models
{
    public class EmailMessage
    {
        public EmailMessage()
        {
            EmailId = Guid.NewGuid().ToString();
            IsBodyHtml = true;
            Sender = "";
            Recipients = "";
            CCRecipients = "";
            BCCRecipients = "";
            Subject = "";
            Body = "";
            AttachmentsFolder = "";
            Attachments = "";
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
