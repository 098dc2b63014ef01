/*
 * Runs the email and message queue tasks against the local SMTP server and the Twilio endpoint,
 * then reads what was delivered. Each test writes files into the queue folders. It executes the
 * shared task instance and checks which folder the file lands in: Sent, Failed or left in place.
 * For email, it also polls the mailbox for copies whose subject holds the test's id, and for
 * WhatsApp it reads the recorded Twilio messages. The constructor deletes both queue folders
 * before every test.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using Email.Tasks;
using Messaging.Tasks;
using Newtonsoft.Json;
using QueueLocations;
using Tasks.Base;
using Xunit;

namespace Messaging.Tests
{
    /// <summary>
    /// EmailQueue (Email) and MessageQueue (Messaging) run as the service runs them, with the settings of this
    /// project's App.config, against the SMTP server and the Twilio stand-in on 127.0.0.1.
    /// </summary>
    public class QueueTests
    {
        /// <summary>
        /// Folder where the SMTP server drops each delivered message as a file.
        /// </summary>
        private const string Mailbox = "/var/mail/backend/mailbox/new";
        private const string TwilioMessages = "/var/tmp/backend/twilio/messages";
        private static readonly FileInfo LogFile = new FileInfo(Path.Combine(Path.GetTempPath(), "messaging-tests.log"));
        // A task names its own log repository, so each is made once.
        private static readonly EmailQueue EmailQueue = new EmailQueue(Trigger.WhenServiceStarts(), LogFile);
        private static readonly MessageQueue MessageQueue = new MessageQueue(Trigger.WhenServiceStarts(), LogFile);
        /// <summary>
        /// A new value for each test, because xUnit builds a new instance for each one; it names
        /// the queued file and tags the subject and message text.
        /// </summary>
        private readonly string id = Guid.NewGuid().ToString("N");

        public QueueTests()
        {
            // Deletes both queues with their Sent and Failed folders, so earlier tests leave
            // nothing behind.
            foreach (var queue in new[] { Locations.EmailQueue, Locations.MessageQueue })
                if (Directory.Exists(queue))
                {
                    Directory.Delete(queue, true);
                }
        }

        /// <summary>
        /// Writes one .email file named by the test id into the given queue and returns its file
        /// name. Empty recipient strings produce a message the queue fails to send.
        /// </summary>
        private string QueueEmail(string queue, string to = "to@example.test", string cc = "cc@example.test", string bcc = "bcc@example.test", string attachments = "")
        {
            Directory.CreateDirectory(queue);
            var file = id + ".email";
            File.WriteAllText(queue + file, JsonConvert.SerializeObject(new
            {
                Sender = "sender@example.test", Recipients = to, CCRecipients = cc, BCCRecipients = bcc, Subject = "Test " + id, Body = "<p>Hello</p>", Attachments = attachments
            }));
            return file;
        }

        /// <summary>Every copy the SMTP server delivered of the message whose subject holds this test's id.</summary>
        private string[] Delivered(int copies)
        {
            // Polls up to 100 times, 100 ms apart, about ten seconds in all, stopping once the
            // wanted number of copies has arrived; it returns what it found even if fewer arrived.
            string[] mails = { };
            for (var i = 0; i < 100 && mails.Length < copies; i++, Thread.Sleep(100))
                mails = Directory.EnumerateFiles(Mailbox).Select(File.ReadAllText).Where(x => x.Contains("Test " + id)).ToArray();
            return mails;
        }

        [Fact]
        public void EmailQueueSendsAnEmailWithItsAttachmentToEveryRecipient()
        {
            Directory.CreateDirectory(Locations.EmailQueue + "attachments");
            // The attachment sits in the queue's attachments subfolder, and the message names it
            // only by file name.
            File.WriteAllText(Locations.EmailQueue + "attachments\\report.txt", "report");
            var file = QueueEmail(Locations.EmailQueue, attachments: "report.txt");

            EmailQueue.Execute();

            Assert.True(File.Exists(Locations.EmailQueue + "Sent\\" + file));
            // One copy each for the to, cc and bcc recipients.
            var mails = Delivered(3);
            Assert.Equal(3, mails.Length);
            Assert.All(mails, x => Assert.Contains("Cc: cc@example.test", x));
            Assert.All(mails, x => Assert.Contains("report.txt", x));
            // Only the bcc copy names the bcc address, in its Delivered-To header.
            Assert.Contains(mails, x => x.Contains("Delivered-To: bcc@example.test"));
        }

        [Fact]
        public void MessageQueueSendsAnEmail()
        {
            var file = QueueEmail(Locations.MessageQueue);

            MessageQueue.Execute();

            Assert.True(File.Exists(Locations.MessageQueue + "Sent\\" + file));
            Assert.Equal(3, Delivered(3).Length);
        }

        [Fact]
        public void MessageQueueRunsSendWhatsappMessageThroughTwilio()
        {
            Directory.CreateDirectory(Locations.MessageQueue);
            File.WriteAllText(Locations.MessageQueue + id + ".wapp", JsonConvert.SerializeObject(new
            {
                Command = "SendWhatsappMessage",
                Parameters = new[] { new { Company = "Acme", Recipient = "+15555550123", Message = "Hello " + id } }
            }));

            MessageQueue.Execute();

            Assert.True(File.Exists(Locations.MessageQueue + "Sent\\" + id + ".wapp"));
            // Exactly one recorded Twilio message holds this test's text.
            var sent = Directory.EnumerateFiles(TwilioMessages).Select(File.ReadAllText).Single(x => x.Contains("Hello " + id));
            Assert.Contains("\"to\": \"whatsapp:+15555550123\"", sent);
        }

        [Fact]
        public void MessageQueueRunsACommandWithoutCompany()
        {
            Directory.CreateDirectory(Locations.MessageQueue);
            File.WriteAllText(Locations.MessageQueue + id + ".wapp", JsonConvert.SerializeObject(new
            {
                Command = "SendWhatsappMessage",
                Parameters = new[] { new { Recipient = "+15555550123", Message = "Hello " + id } }
            }));

            MessageQueue.Execute();

            Assert.True(File.Exists(Locations.MessageQueue + "Sent\\" + id + ".wapp"));
            // A parameter without a Company is still sent, exactly once.
            Assert.Single(Directory.EnumerateFiles(TwilioMessages).Select(File.ReadAllText), x => x.Contains("Hello " + id));
        }

        [Fact]
        public void PauseFilesHoldTheQueues()
        {
            var email = QueueEmail(Locations.EmailQueue);
            // The email queue pauses on pause.txt, while the message queue below pauses on
            // ~pause.txt.
            File.WriteAllText(Locations.EmailQueue + "pause.txt", "");
            var message = QueueEmail(Locations.MessageQueue);
            File.WriteAllText(Locations.MessageQueue + "~pause.txt", "");

            EmailQueue.Execute();
            MessageQueue.Execute();

            // Both files stay where they were, unsent.
            Assert.True(File.Exists(Locations.EmailQueue + email));
            Assert.True(File.Exists(Locations.MessageQueue + message));
        }

        [Fact]
        public void AMessageThatFailsGoesToTheFailedFolderWithItsError()
        {
            // Empty to, cc and bcc lists, so sending fails for both queues.
            var email = QueueEmail(Locations.EmailQueue, "", "", "");
            var message = QueueEmail(Locations.MessageQueue, "", "", "");

            EmailQueue.Execute();
            MessageQueue.Execute();

            // Email failures go to the EmailFailed location, while message queue failures go to a
            // Failed subfolder of the queue; each gets an .err file named by the id.
            Assert.True(File.Exists(Locations.EmailFailed + email));
            Assert.True(File.Exists(Locations.EmailFailed + id + ".err"));
            Assert.True(File.Exists(Locations.MessageQueue + "Failed\\" + message));
            Assert.True(File.Exists(Locations.MessageQueue + "Failed\\" + id + ".err"));
        }

        [Fact]
        public void EmailQueueRefusesAnAttachmentOutsideItsAttachmentsFolder()
        {
            // Writes a file next to the queue folder, outside it.
            File.WriteAllText(Locations.EmailQueue.TrimEnd('\\') + ".secret", "secret");
            // The relative path leads out of the attachments folder to the file written above.
            var file = QueueEmail(Locations.EmailQueue, attachments: "../../EmailQueue.secret");

            EmailQueue.Execute();

            Assert.True(File.Exists(Locations.EmailFailed + file));
            // The error file gives the reason, and the message goes to EmailFailed.
            Assert.Contains("outside the attachments folder", File.ReadAllText(Locations.EmailFailed + id + ".err"));
        }
    }
}
