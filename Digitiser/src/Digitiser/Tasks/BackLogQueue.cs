/*
 * Drains the back-log queue folder in one pass. Stale .err files there are deleted, then each .dac
 * and .djc file listed at the start is read and handled, unless a ~pause.txt marker appears. Text
 * that starts with a command key is deserialised and run as a reflection command. Any other text
 * goes through Asset.ProcessCall, then shift-end, email-alert and planned-work copy handling. A
 * successful file is moved into Processed under its company folder, and an exception moves it into
 * Failed with a matching .err file; the constructor only logs.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Reflection.Models;
using Tasks.Base;
using Digitiser.Helper_Classes;
using Digitiser.Models;
using System.Web;

namespace Digitiser.Tasks
{
    public class BackLogQueue : TaskBase
    {
        public BackLogQueue(Trigger trigger, FileInfo logFile) :
            base("Process BackLogQueue", "Performs processing of the back log queue", trigger, logFile)
        {
            Log.Info("Process the Back Log queue");
            Log.Debug($"Parameter 'trigger' is '{trigger}'");
        }

        /// <summary>
        /// Each file is handled in its own try/catch, so one bad file does not stop the rest. An
        /// exception thrown inside the catch block itself, such as a failed move, ends the whole
        /// run.
        /// </summary>
        public override void Execute()
        {
            Log.Info("Processing the Back Log queue");

            var digitiserFolder = QueueLocations.Locations.Digitiser;
            var queueFolder = QueueLocations.Locations.BackLogQueue;
            var sendAlertEmails = Convert.ToBoolean(ConfigurationManager.AppSettings["DigitiserNotifications"]);

            Directory.CreateDirectory(digitiserFolder);
            Directory.CreateDirectory(queueFolder);

            var deleteExtensions = new[] { ".err" };

            // This runs before the pause check, so leftover .err files in the queue folder are
            // removed even when the queue is paused.
            Directory.EnumerateFiles(queueFolder)
                .Where(x => deleteExtensions.Any(ext => ext.ToLower() == Path.GetExtension(x).ToLower()))
                .ToList()
                .ForEach(x => File.Delete(x));

            //no pause? Process the queue
            if (File.Exists(queueFolder + "~pause.txt") == false)
            {
                var extensions = new[] { ".dac", ".djc" };
                // The list is taken once, so progress and as-built copies written into this folder
                // during the loop are picked up on a later run, not this one.
                List<string> queueFiles = Directory.EnumerateFiles(queueFolder)
                    .Where(x => extensions.Any(ext => ext.ToLower() == Path.GetExtension(x).ToLower()))
                    .Select(Path.GetFileName).ToList();

                Log.Info("Files in queue: " + queueFiles.Count);

                foreach (var dacFile in queueFiles)
                {
                    //Check for pause request
                    if (File.Exists(queueFolder + "~pause.txt")) break;

                    var sw = new Stopwatch();
                    sw.Start();

                    try
                    {
                        Log.Info("Processing file " + dacFile);

                        bool success = false;

                        string dacString = File.ReadAllText(queueFolder + dacFile);
                        string company = "";

                        // The test runs on lower-cased text and allows no leading whitespace, so
                        // {"Command": and {"command": both count, while any other start is treated
                        // as a dac call.
                        if (dacString.ToLower().StartsWith("{\"command\":")) //command
                        {
                            var command = JsonConvert.DeserializeObject<ReflectionCommand>(dacString);
                            // The first parameter set is stamped and the file is rewritten before
                            // the command runs, so a file later moved to Failed keeps the time of
                            // this attempt and an empty LastError.
                            command.Parameters[0]["LastExecution"] = DateTime.Now.ToString();
                            command.Parameters[0]["LastError"] = "";
                            File.WriteAllText(queueFolder + dacFile, JsonConvert.SerializeObject(command));

                            // Company comes from the first parameter set that has a Company entry.
                            // If none has one, FirstOrDefault yields null, the indexer throws and
                            // the file goes to Failed.
                            company = command.Parameters.Where(x => x["Company"] != null).FirstOrDefault()["Company"].ToString();

                            success = ReflectionCommandRunner.RunCommandWithParameters<bool>(command);
                        }
                        else //Dac
                        {
                            var dacCall = new Asset { CallJson = dacString };
                            // ProcessCall fills dacCall.Data. The lookups below expect a data
                            // dictionary with company, json and featclass entries, and a missing
                            // key throws and sends the file to Failed.
                            success = dacCall.ProcessCall();

                            var dacCallData = (Dictionary<string, object>)dacCall.Data["data"];
                            company = dacCallData["company"].ToString();

                            //support for email alert
                            var jsonDataToPost = (JObject)dacCallData["json"];

                            var featClass = dacCallData["featclass"].ToString();

                            //New CheckShiftEndTrigger
                            Triggers.CheckShiftEndTrigger(dacCallData);

                            //Email stuff
                            string sendEmailTrigger = KPortal.GetConfigSetting(company, "SENDEMAILTRIGGER");
                            // Both tests are substring matches. Example: featClass MC_LTemplate
                            // matches the entry MC_LTemplate|userid, the text after the last '|'
                            // gives userid, and the alert is sent when userid appears anywhere in
                            // the record's JSON text, as a key or a value.
                            if (sendEmailTrigger != null && sendEmailTrigger.Contains(featClass))
                            {
                                //SENDEMAILTRIGGER=CT_BTemplate|userid,sales_LT_Report|userid,MC_LTemplate|userid,MC_PTemplate|userid

                                var triggerEntries = sendEmailTrigger.Split(new char[] { ',' });
                                var triggerEntry = triggerEntries.Where(x => x.Contains(featClass)).FirstOrDefault();
                                var userNameField = triggerEntry.Split(new char[] { '|' }).LastOrDefault();

                                if (jsonDataToPost.ToString().Contains(userNameField))
                                {
                                    SendEmails.SendAlertEmail(dacCallData);
                                }
                            }
                            var emailalert = jsonDataToPost["SendEmailAlert"];
                            // This check does not depend on the trigger above, so a record that
                            // meets both sends the alert twice. A SendEmailAlert value that cannot
                            // convert to bool throws.
                            if (emailalert != null && (bool)emailalert)
                            {
                                SendEmails.SendAlertEmail(dacCallData);
                            }

                            // A planned-work form (formname=PM-) spawns a progress copy (PS-),
                            // plus an as-built copy (AB-) when taskstatus is "completed". Here
                            // every "PM-" in the record text, in any case, is replaced, not only the
                            // form name.
                            if (dacString.ToLower().Contains("&formname=pm-"))//contains PM
                            {
                                Log.Error("Creating progress dac");

                                //Change to \ps-
                                string guid = System.Guid.NewGuid().ToString().Substring(1, 6);
                                // The name is a day-first timestamp to milliseconds plus six GUID
                                // characters, so copies made within the same millisecond are still
                                // very unlikely to clash.
                                string path = queueFolder + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + " - " + guid + ".dac";

                                string copyDacString = Regex.Replace(dacString, "PM-", "PS-", RegexOptions.IgnoreCase);
                                File.AppendAllText(path, copyDacString);

                                Log.Error("Finished creating progress dac");

                                // The progress copy is already on disk at this point. A record
                                // with no taskstatus throws here, and the source file goes to
                                // Failed while the copy stays queued.
                                if (jsonDataToPost["taskstatus"].ToString().ToLower() == "completed")
                                {
                                    Log.Error("Creating asbuilt dac");

                                    guid = System.Guid.NewGuid().ToString().Substring(1, 6);
                                    path = queueFolder + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + " - " + guid + ".dac";

                                    copyDacString = Regex.Replace(dacString, "PM-", "AB-", RegexOptions.IgnoreCase);
                                    File.AppendAllText(path, copyDacString);

                                    Log.Error("Finished creating asbuilt dac");
                                }
                            }

                        }

                        //Move file to the processed holding area
                        if (success)
                        {
                            // GetFullPath resolves any .. in the company name, so the prefix test
                            // rejects a company that would place the file outside Processed. An
                            // empty company resolves to Processed itself.
                            var processedRoot = Path.GetFullPath(digitiserFolder + @"\Processed\");
                            var processedDestination = Path.GetFullPath(digitiserFolder + @"\Processed\" + company + @"\");
                            if (!processedDestination.StartsWith(processedRoot, StringComparison.OrdinalIgnoreCase))
                                throw new Exception("Invalid company folder");
                            Directory.CreateDirectory(digitiserFolder + "Processed");
                            Directory.CreateDirectory(processedDestination);
                            // File.Move throws when the target exists, so an older file of the
                            // same name is deleted first and the newer one replaces it.
                            if (File.Exists(processedDestination + dacFile)) File.Delete(processedDestination + dacFile);
                            // This is reached only when success is true. A false result leaves the
                            // file in the queue folder, so it is read again on the next run.
                            File.Move(queueFolder + dacFile, processedDestination + dacFile);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Five known messages get a subfolder of their own. For example, No
                        // company defined sends the file to Failed\No company defined\, and any
                        // other message leaves it directly in Failed\.
                        var destFolder = "Failed\\";
                        if (ex.Message == "K-Portal K-Config.txt not found") destFolder += ex.Message + "\\";
                        if (ex.Message == "No company defined") destFolder += ex.Message + "\\";
                        if (ex.Message == "No points defined") destFolder += ex.Message + "\\";
                        if (ex.Message == "Invalid linear feature") destFolder += ex.Message + "\\";
                        if (ex.Message == "Invalid area feature") destFolder += ex.Message + "\\";

                        Directory.CreateDirectory(digitiserFolder + destFolder);
                        if (File.Exists(digitiserFolder + destFolder + dacFile)) File.Delete(digitiserFolder + destFolder + dacFile);
                        File.Move(queueFolder + dacFile, digitiserFolder + destFolder + dacFile);
                        // The .err file sits beside the moved file and holds the full exception
                        // text, stack trace included.
                        File.WriteAllText(digitiserFolder + destFolder + Path.GetFileNameWithoutExtension(dacFile) + ".err", ex.ToString());

                        Log.Error("Error " + ex);
                    }
                    finally
                    {
                        // This runs for success and failure alike, so every file logs its elapsed
                        // time.
                        sw.Stop();

                        Log.Info("Completed processing of file " + dacFile + " in " + sw.Elapsed);
                    }

                }
            }
            else
            {
                Log.Info("Queue paused");
            }
            Log.Info("Finished processing the Back Log queue");
        }
    }
}
