using System;
using Newtonsoft.Json;

namespace Email.Models
{
    /// <summary>
    /// Defines an E-mail to send to users
    /// as EmailId might not be in the JSON, set as get and setter
    /// </summary>
    public class EmailMessage
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public EmailMessage()
        {
            EmailId = System.Guid.NewGuid().ToString();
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

        /// <summary>
        /// Defines the unique identifier of the e-mail
        /// </summary>
        public string EmailId { get; set; }

        /// <summary>
        /// Defines if the Body of the e-mail is html
        /// </summary>
        public bool IsBodyHtml { get; set; }

        /// <summary>
        /// Defines the e-mail address of the sender
        /// </summary>
        public string Sender { get; set; }

        /// <summary>
        /// Defines the e-mail address(es) of the recipient(s)
        /// </summary>
        public string Recipients { get; set; }

        /// <summary>
        /// Defines the e-mail address(es) of the carbon copy(s)
        /// </summary>
        public string CCRecipients { get; set; }

        /// <summary>
        /// Defines the e-mail address(es) of the Blind Carbon copy(s)
        /// </summary>
        public string BCCRecipients { get; set; }

        /// <summary>
        /// Defines the subject matter of the e-mail
        /// </summary>
        public string Subject { get; set; }

        /// <summary>
        /// Defines the email body
        /// </summary>
        public string Body { get; set; }

        /// <summary>
        /// Defines the folder of the attachments
        /// </summary>
        public string AttachmentsFolder { get; set; }

        /// <summary>
        /// Defines the email attachments
        /// </summary>
        public string Attachments { get; set; }
    }
}
