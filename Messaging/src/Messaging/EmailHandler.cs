/*
 * Sends e-mail over SSL SMTP using the SMTPHost, SMTPPort, SMTPUsername and SMTPPassword app
 * settings, read once per handler. The message overload builds a multi-recipient message with
 * attachments and lets any send error propagate to the caller; the three-string overload sends
 * plain text to one address and converts every exception into false.
 */
using Messaging.Models;
using System;
using System.Configuration;
using System.Linq;
using System.Net.Mail;

namespace Messaging
{
    public class EmailHandler
    {

        private readonly string host = ConfigurationManager.AppSettings["SMTPHost"];
        /// <summary>
        /// A field initialiser, so a missing or non-numeric SMTPPort throws when the handler is
        /// constructed.
        /// </summary>
        private readonly int port = int.Parse(ConfigurationManager.AppSettings["SMTPPort"]);
        private readonly string username = ConfigurationManager.AppSettings["SMTPUsername"];
        private readonly string password = ConfigurationManager.AppSettings["SMTPPassword"];

        /// <summary>
        /// Send an email.
        /// </summary>
        /// <param name="Message">Details of the email message to send</param>
        public bool SendEmail(EmailMessage Message)
        {
            var netClient = new SmtpClient(host, port);
            netClient.EnableSsl = true;
            // Must stay before the Credentials line: setting UseDefaultCredentials replaces any
            // credentials already set.
            netClient.UseDefaultCredentials = false;
            netClient.DeliveryMethod = SmtpDeliveryMethod.Network;
            netClient.Credentials = new System.Net.NetworkCredential(username, password);

            MailMessage mailMessage = new MailMessage();
            mailMessage.From = new MailAddress(Message.Sender);

            // Null gives no recipients; empty entries from doubled or trailing commas are skipped,
            // so "a,b," yields two. Spaces around entries are not trimmed.
            string[] recipients = Message.Recipients == null ? new string[] { } : Message.Recipients.Split(',');
            foreach (string item in recipients.Where(x => x != ""))
            {
                mailMessage.To.Add(item);
            }

            string[] CCRecipients = Message.CCRecipients == null ? new string[] { } : Message.CCRecipients.Split(',');
            foreach (string item in CCRecipients.Where(x => x != ""))
            {
                mailMessage.CC.Add(item);
            }

            string[] BCCRecipients = Message.BCCRecipients == null ? new string[] { } : Message.BCCRecipients.Split(',');
            foreach (string item in BCCRecipients.Where(x => x != ""))
            {
                mailMessage.Bcc.Add(item);
            }

            string[] attachments = Message.Attachments == null ? new string[] { } : Message.Attachments.Split(',');
            foreach (string item in attachments.Where(x => x != ""))
            {
                // Folder and name are joined by plain concatenation, so AttachmentsFolder needs a
                // trailing separator: "C:\mail" with "a.pdf" opens "C:\maila.pdf".
                mailMessage.Attachments.Add(new Attachment(Message.AttachmentsFolder + item));
            }


            mailMessage.Subject = Message.Subject;
            mailMessage.IsBodyHtml = Message.IsBodyHtml;
            mailMessage.Body = Message.Body;

            // Disposing the message closes attachment files, including when Send throws; a true
            // result therefore means Send returned.
            using (netClient)
            using (mailMessage)
            {
                netClient.Send(mailMessage);
            }
            return true;
        }

        /// <summary>
        /// Send an email from the system address (otherwise use the one in the call overload)
        /// </summary>
        public bool SendEmail(string Recipient, string Subject, string Body, string Sender = "console.alert@mailer.example")
        {
            // Returns false for any failure, for example a malformed Recipient rejected by the
            // MailMessage constructor.
            try
            {
                var netClient = new SmtpClient(host, port);
                netClient.EnableSsl = true;
                netClient.UseDefaultCredentials = false;
                netClient.DeliveryMethod = SmtpDeliveryMethod.Network;
                netClient.Credentials = new System.Net.NetworkCredential(username, password);
                MailMessage mailMessage = new MailMessage(Sender, Recipient);
                mailMessage.Subject = Subject;
                mailMessage.Body = Body;
                netClient.Send(mailMessage);
                return true;
            }
            catch (Exception)
            {
                return false;
            }

        }
    }
}
