/*
 * Sends queued e-mails that are stored as JSON files with the .email extension in the e-mail queue
 * folder. Each run lists the queue, turns each file back into an EmailMessage and hands it to
 * EmailHandler. Sent files move to a Sent subfolder. Files that throw move to the failed folder
 * with a matching .err file. A pause.txt file in the queue folder stops processing before the
 * listing or between files.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Email.Models;
using log4net;
using QueueLocations;
using Tasks.Base;

namespace Email.Tasks
{
    /// <summary>
    /// Executes the email queue task
    /// </summary>
    public class EmailQueue : TaskBase
    {
        /// <summary>
        /// Constructor method
        /// </summary>
        /// <param name="trigger">Expects a trigger</param>
        /// <param name="logFile">Expects a log file</param>
        public EmailQueue(Trigger trigger, FileInfo logFile) : base("Processing E-mails.", "Sends e-mails from the e-mail queuq.", trigger, logFile)
        {
            Log.Info("Process E-mails.");
            Log.Debug($"Parameter 'trigger' is '{trigger.ToString()}'");
        }

        /// <summary>
        /// Task for the executing of the queue.
        /// </summary>
        public override void Execute()
        {
            Log.Info("Executing the sending of e-mails");

            // File names are joined by plain string concatenation, so these folder values need a
            // trailing separator for the files to land inside them.
            string digitiserFolder = Locations.Digitiser;
            string emailFolder = Locations.EmailQueue;

            Directory.CreateDirectory(digitiserFolder);
            Directory.CreateDirectory(emailFolder);
            Directory.CreateDirectory(emailFolder + "attachments");

            // Clears .err files left in the queue folder, so stale error notes don't pile up there
            // between runs.
            Directory.EnumerateFiles(emailFolder, "*.err").ToList()
                .ForEach(x => { File.Delete(x); });

            if (!File.Exists(emailFolder + "pause.txt"))
            {
                var emails = Directory.EnumerateFiles(emailFolder, "*.email").Select(Path.GetFileName).ToList();

                Log.Info("Files in queue: " + emails.Count);

                foreach (string file in emails)
                {
                    // Returning here leaves this file and every later one in the queue for a later
                    // run.
                    if (File.Exists(emailFolder + "pause.txt"))
                        return;

                    Stopwatch watch = new Stopwatch();
                    watch.Start();

                    try
                    {
                        // JSON fields that are missing keep the constructor defaults, such as a
                        // new EmailId and IsBodyHtml true.
                        EmailMessage message = Newtonsoft.Json.JsonConvert.DeserializeObject<EmailMessage>(File.ReadAllText(emailFolder + file));
                        // Overwrites any folder given in the JSON, so attachments always resolve
                        // from the queue's own attachments folder.
                        message.AttachmentsFolder = emailFolder + "attachments\\";

                        EmailHandler handler = new EmailHandler();
                        // On a false result the file is not moved, so it stays queued and is tried
                        // again next run.
                        if (handler.SendEmail(message))
                        {
                            string sentFolder = emailFolder + "\\Sent\\";
                            Directory.CreateDirectory(sentFolder);

                            // Any older file of the same name is removed first, because File.Move
                            // throws when the target exists.
                            if (File.Exists(sentFolder + file))
                            { File.Delete(sentFolder + file); }

                            File.Move(emailFolder + file, sentFolder + file);
                        }
                    }
                    catch (Exception e)
                    {
                        Directory.CreateDirectory(Locations.EmailFailed);
                        if (File.Exists(Locations.EmailFailed + file))
                        { File.Delete(Locations.EmailFailed + file); }

                        File.Move(emailFolder + file, Locations.EmailFailed + file);
                        // The error text takes the e-mail's base name, so "abc.email" gets
                        // "abc.err".
                        File.WriteAllText(Locations.EmailFailed + Path.GetFileNameWithoutExtension(file) + ".err", e.ToString());

                        Log.Error("Error " + e);
                    }
                    finally
                    {
                        watch.Stop();
                        Log.Info("Completed processing of file " + file + " in " + watch.Elapsed);
                    }
                }
            }
        }
    }
}
