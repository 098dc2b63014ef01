/*
 * Drains the digitiser queue folder in the same way as the back-log task, and also accepts .form
 * files. A false result from a command or dac call is thrown as an error, so the file lands in
 * Failed instead of staying queued. Dac calls also look up a per-feature-class parent field. When
 * a record names a parent, CreateUpdateInspectJsonDJC writes a new UpdateInspectJson command file
 * into this same queue, and the command branch of Execute runs it on a later pass. Planned-work
 * copies rename only the form name, FOID and form field.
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
    public class DigitiserQueue : TaskBase
    {
        public DigitiserQueue(Trigger trigger, FileInfo logFile) :
            base("Process the digitiser queue", "Performs processing of the digitiser queue.", trigger, logFile)
        {
            Log.Info("Process the digitiser queue");
            Log.Debug($"Parameter 'trigger' is '{trigger}'");
        }

        /// <summary>
        /// Builds command JSON by hand and drops it into the digitiser queue. The text begins
        /// {"Command":, so Execute later takes its command branch and finds Company in the single
        /// parameter set.
        /// </summary>
        private void CreateUpdateInspectJsonDJC(string company, string sParentFOID, string sJSON)
        {
            // Backslashes are doubled before quotes are escaped, because the other order would
            // also double the backslash added to each quote. Example: the characters a, quote, b
            // become a, backslash, quote, b.
            sJSON = sJSON.Replace("\\", "\\\\").Replace("\"", "\\\"");
            // Company and parent FOID are written as JSON strings, escaped. The InspectJson value
            // gets a space at each end.
            string djc = "{\"Command\":\"UpdateInspectJson\",\"Parameters\":[{\"Company\":" + JsonConvert.ToString(company) + ",\"Foid\":" + JsonConvert.ToString(sParentFOID) + ",\"InspectJson\":\" " + sJSON + " \"}]}";

            //create GUID
            string guid = System.Guid.NewGuid().ToString().Substring(1, 6);

            //Setup path
            string queueFolder = QueueLocations.Locations.DigitiserQueue;
            // The dash is set between U+00A0 no-break spaces, unlike the plain spaces in the
            // planned-work copy names. A millisecond timestamp plus six GUID characters keeps
            // names apart.
            string path = queueFolder + System.DateTime.Now.ToString("ddMMyyyyHHmmssfff") + "\u00A0-\u00A0" + guid + ".djc";

            System.IO.File.WriteAllText(path, djc);

        }

        /// <summary>
        /// Each file runs in its own try/catch, so one failure does not stop the others. An
        /// exception from the moves inside the catch block ends the run.
        /// </summary>
        public override void Execute()
        {
            Log.Info("Processing the digitiser queue");

            var digitiserFolder = QueueLocations.Locations.Digitiser;
            var queueFolder = QueueLocations.Locations.DigitiserQueue;
            var sendAlertEmails = Convert.ToBoolean(ConfigurationManager.AppSettings["DigitiserNotifications"]);

            Directory.CreateDirectory(digitiserFolder);
            Directory.CreateDirectory(queueFolder);

            var deleteExtensions = new[] { ".err" };

            // This runs before the pause check, so .err files in the queue folder are cleared even
            // while the queue is paused.
            Directory.EnumerateFiles(queueFolder)
                .Where(x => deleteExtensions.Any(ext => ext.ToLower() == Path.GetExtension(x).ToLower()))
                .ToList()
                .ForEach(x => File.Delete(x));

            //no pause? Process the queue
            if (File.Exists(queueFolder + "~pause.txt") == false)
            {
                var extensions = new[] { ".dac", ".djc", ".form" };
                // The list is taken once, so .djc parent updates and planned-work copies written
                // during this loop wait for the next run.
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

                        // This is a case-insensitive prefix test with no leading whitespace
                        // allowed; any other text is handled as a dac call.
                        if (dacString.ToLower().StartsWith("{\"command\":")) //command
                        {
                            var command = JsonConvert.DeserializeObject<ReflectionCommand>(dacString);
                            // The stamp is written back to the file before the command runs, so a
                            // failed command file keeps the time of this attempt.
                            command.Parameters[0]["LastExecution"] = DateTime.Now.ToString();
                            command.Parameters[0]["LastError"] = "";
                            File.WriteAllText(queueFolder + dacFile, JsonConvert.SerializeObject(command));

                            // A command with no parameter set holding Company gets null from
                            // FirstOrDefault, throws here, and goes to Failed.
                            company = command.Parameters.Where(x => x["Company"] != null).FirstOrDefault()["Company"].ToString();

                            success = ReflectionCommandRunner.RunCommandWithParameters<bool>(command);
                        }
                        else //Dac
                        {
                            var dacCall = new Asset { CallJson = dacString };
                            // The data dictionary must hold company, json and featclass entries,
                            // or the lookups below throw and the file goes to Failed.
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
                            // Both tests are substring matches. The first entry containing
                            // featClass supplies the text after its last '|', and the alert goes
                            // out when that text occurs anywhere in the record JSON.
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
                            // This is independent of the trigger rule above, so both can fire for
                            // one record and send two alerts.
                            if (emailalert != null && (bool)emailalert)
                            {
                                SendEmails.SendAlertEmail(dacCallData);
                            }

                            //Parentage stuff

                            var parentField = KPortal.GetConfigSetting(company, featClass + "-ParentField");

                            // The per-class "<featclass>-ParentField" setting names the field that
                            // holds the parent FOID. A record without that field has no parent.
                            if (parentField != null)
                            {
                                // The ?. turns a missing field into null, so a record that lacks
                                // the named field, or has it empty, gets no parent update.
                                var parentFieldValue = jsonDataToPost[parentField]?.ToString();

                                if (parentFieldValue != null && parentFieldValue != "")
                                {
                                    // The whole record JSON, as JObject text, becomes the
                                    // InspectJson value for the parent FOID.
                                    CreateUpdateInspectJsonDJC(company, parentFieldValue, dacCallData["json"].ToString());
                                }
                            }

                            if (dacString.ToLower().Contains("&formname=pm-"))//contains PM
                            {
                                Log.Error("Creating progress dac");

                                //Change to \ps-
                                string guid = System.Guid.NewGuid().ToString().Substring(1, 6);
                                // The new name has a millisecond timestamp and six GUID
                                // characters, with plain spaces around the dash.
                                string path = queueFolder + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + " - " + guid + ".dac";

                                // Only the form name, FOID and form field are renamed, in any case
                                // as the check above, and a "Foid=" key comes out as lower-case
                                // "foid=".
                                string copyDacString = Regex.Replace(Regex.Replace(Regex.Replace(dacString, "formname=PM-", "formname=PS-", RegexOptions.IgnoreCase), "Foid=PM-", "foid=PS-", RegexOptions.IgnoreCase), "\"form\"=\"PM-", "\"form\"=\"PS-", RegexOptions.IgnoreCase);

                                // AppendAllText creates the file when it is absent, so with a
                                // fresh name the file holds only the copy.
                                File.AppendAllText(path, copyDacString);

                                Log.Error("Finished creating progress dac");

                                // The progress copy already exists here. A record with no
                                // taskstatus throws, and the source goes to Failed while the copy
                                // stays queued.
                                if (jsonDataToPost["taskstatus"].ToString().ToLower() == "completed")
                                {
                                    Log.Error("Creating asbuilt dac");

                                    guid = System.Guid.NewGuid().ToString().Substring(1, 6);
                                    path = queueFolder + DateTime.Now.ToString("ddMMyyyyHHmmssfff") + " - " + guid + ".dac";


                                    copyDacString = Regex.Replace(Regex.Replace(Regex.Replace(dacString, "formname=PM-", "formname=AB-", RegexOptions.IgnoreCase), "Foid=PM-", "foid=AB-", RegexOptions.IgnoreCase), "\"form\"=\"PM-", "\"form\"=\"AB-", RegexOptions.IgnoreCase);

                                    File.AppendAllText(path, copyDacString);

                                    Log.Error("Finished creating asbuilt dac");
                                }
                            }

                        }

                        //Move file to the processed holding area
                        if (success)
                        {
                            var processedRoot = Path.GetFullPath(digitiserFolder + @"\Processed\");
                            // GetFullPath resolves any .. in the company name, and the prefix test
                            // rejects a destination outside Processed. An empty company resolves
                            // to Processed itself.
                            var processedDestination = Path.GetFullPath(digitiserFolder + @"\Processed\" + company + @"\");
                            if (!processedDestination.StartsWith(processedRoot, StringComparison.OrdinalIgnoreCase))
                                throw new Exception("Invalid company folder");
                            Directory.CreateDirectory(digitiserFolder + "Processed");
                            Directory.CreateDirectory(processedDestination);
                            // File.Move throws on an existing target, so a same-named older file
                            // is deleted first.
                            if (File.Exists(processedDestination + dacFile)) File.Delete(processedDestination + dacFile);
                            File.Move(queueFolder + dacFile, processedDestination + dacFile);
                        }
                        else
                        {
                            // Unlike the back-log task, a false result becomes an exception, so
                            // the file goes to Failed with an .err file instead of staying queued.
                            throw new Exception("Failed to processs file");
                        }

                    }
                    catch (Exception ex)
                    {
                        // Known messages get their own subfolder, for example Failed\Invalid area
                        // feature\. Other messages go straight into Failed\.
                        var destFolder = "Failed\\";
                        if (ex.Message == "K-Portal K-Config.txt not found") destFolder += ex.Message + "\\";
                        if (ex.Message == "No company defined") destFolder += ex.Message + "\\";
                        if (ex.Message == "No points defined") destFolder += ex.Message + "\\";
                        if (ex.Message == "Invalid linear feature") destFolder += ex.Message + "\\";
                        if (ex.Message == "Invalid area feature") destFolder += ex.Message + "\\";

                        Directory.CreateDirectory(digitiserFolder + destFolder);
                        if (File.Exists(digitiserFolder + destFolder + dacFile)) File.Delete(digitiserFolder + destFolder + dacFile);
                        File.Move(queueFolder + dacFile, digitiserFolder + destFolder + dacFile);
                        // The .err file takes the queued file's base name and holds the full
                        // exception text.
                        File.WriteAllText(digitiserFolder + destFolder + Path.GetFileNameWithoutExtension(dacFile) + ".err", ex.ToString());

                        Log.Error("Error " + ex);
                    }
                    finally
                    {
                        // Elapsed time is logged for every file, whether it succeeded or failed.
                        sw.Stop();

                        Log.Info("Completed processing of file " + dacFile + " in " + sw.Elapsed);
                    }

                }
            }
            else
            {
                Log.Info("Queue paused");
            }
            Log.Info("Finished processing the digitiser queue");
        }
    }
}
