/*
 * Sends mail over SSL SMTP with the host, port and credentials read from app settings when the
 * handler is built. The message overload fills To, CC, BCC and attachments from comma-separated
 * strings and lets send errors reach the caller; the short overload sends one plain-text message
 * and reports any failure as false.
 */
using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Mail;
using Email.Models;

namespace Email
{
    public class EmailHandler
    {
        private readonly string host = ConfigurationManager.AppSettings["SMTPHost"];
        /// <summary>
        /// Parsed in a field initialiser, so a missing or non-numeric SMTPPort makes constructing
        /// the handler throw.
        /// </summary>
        private readonly int port = int.Parse(ConfigurationManager.AppSettings["SMTPPort"]);
        private readonly string username = ConfigurationManager.AppSettings["SMTPUsername"];
        private readonly string password = ConfigurationManager.AppSettings["SMTPPassword"];

        public bool SendEmail(EmailMessage Message)
        {
            SmtpClient mailer = new SmtpClient(host, port);
            mailer.EnableSsl = true;
            // Set before Credentials, because setting UseDefaultCredentials replaces any
            // credentials already assigned.
            mailer.UseDefaultCredentials = false;
            mailer.DeliveryMethod = SmtpDeliveryMethod.Network;
            mailer.Credentials = new NetworkCredential(username, password);

            MailMessage mail = new MailMessage();
            mail.From = new MailAddress(Message.Sender);

            // Empty entries are dropped, so "a,,b" gives two addresses; a null list adds none.
            foreach (var recip in (Message.Recipients != null ? Message.Recipients.Split(',') : new string[] { }).Where(x => x != ""))
            {
                mail.To.Add(recip);
            }

            foreach (var recip in (Message.CCRecipients != null ? Message.CCRecipients.Split(',') : new string[] { }).Where(x => x != ""))
            {
                mail.CC.Add(recip);
            }

            foreach (var recip in (Message.BCCRecipients != null ? Message.BCCRecipients.Split(',') : new string[] { }).Where(x => x != ""))
            {
                mail.Bcc.Add(recip);
            }

            foreach (var filename in (Message.Attachments != null ? Message.Attachments.Split(',') : new string[] { }).Where(x => x != ""))
            {
                mail.Attachments.Add(new Attachment(AttachmentPath(Message.AttachmentsFolder, filename)));
            }

            mail.Subject = Message.Subject;
            mail.IsBodyHtml = Message.IsBodyHtml;

            mail.Body = Message.Body;
            // Disposing the message also releases attachment files, even when Send throws.
            using (mailer)
            using (mail)
            {
                mailer.Send(mail);
            }
            return true;
        }

        private static string AttachmentPath(string folder, string filename)
        {
            // The trailing separator stops a folder "C:\mail" from matching "C:\mail2\x.pdf"; with
            // "C:\mail\" and "..\x.pdf" the full path is "C:\x.pdf", which fails the check and
            // throws.
            string baseFolder = Path.GetFullPath(string.IsNullOrEmpty(folder) ? "." : folder);
            if (!baseFolder.EndsWith(Path.DirectorySeparatorChar.ToString()))
                baseFolder += Path.DirectorySeparatorChar;

            // The name is joined by plain concatenation, so the folder needs its own trailing
            // separator; with an empty folder the name resolves against the current directory,
            // which is also the base.
            string fullPath = Path.GetFullPath((folder ?? "") + filename);
            if (!fullPath.StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase))
                throw new UnauthorizedAccessException("Attachment '" + filename + "' is outside the attachments folder.");

            return fullPath;
        }

        /// <summary>
        /// Any exception, such as a malformed address, ends as false.
        /// </summary>
        public bool SendEmail(string Recipient, string Subject, string Body, string Sender = "console-alert@notifications.example")
        {
            try
            {
                SmtpClient mailer = new SmtpClient(host, port);
                mailer.EnableSsl = true;
                mailer.UseDefaultCredentials = false;
                mailer.DeliveryMethod = SmtpDeliveryMethod.Network;
                mailer.Credentials = new NetworkCredential(username, password);
                MailMessage mail = new MailMessage(Sender, Recipient);

                mail.Subject = Subject;
                mail.Body = Body;

                mailer.Send(mail);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
