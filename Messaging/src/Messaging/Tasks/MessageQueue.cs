/*
 * Drains the message queue folder, where each .email or .wapp file holds JSON that is either a
 * reflection command or an EmailMessage. A file that succeeds moves to Sent. A file that throws
 * moves to Failed with a matching .err dump. A file whose handler returns false stays in place and
 * is retried on the next Execute. A ~pause.txt file in the queue folder stops the run before it
 * starts or between files.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using Messaging.Models;
using Microsoft.Win32;
using Newtonsoft.Json;
using QueueLocations;
using Reflection.Models;
using Tasks.Base;

namespace Messaging.Tasks
{
    public class MessageQueue : TaskBase
    {
        public MessageQueue(Trigger trigger, FileInfo logFile) : base("Processing messages.", "Sends e-mails from the messages queue.", trigger, logFile)
        {
            Log.Info("Process messages.");
            Log.Debug(string.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }

        public override void Execute()
        {
            Log.Info("Executing the sending of messages");
            // These locations are joined to file names by plain string concatenation, so each must
            // end with a path separator.
            string Repository = Locations.Digitiser;
            string MessageQueue = Locations.MessageQueue;
            Directory.CreateDirectory(Repository);
            Directory.CreateDirectory(MessageQueue);
            Directory.CreateDirectory(MessageQueue + "attachments");

            //Remove the err files
            Directory.EnumerateFiles(MessageQueue, "*.err").ToList().ForEach(x => File.Delete(x));
            // When the pause file is present, the whole queue is skipped for this run, but stale
            // .err files have already been cleared.
            if (!File.Exists(MessageQueue + "~pause.txt"))
            {
                string[] extensions = { ".email", ".wapp" };
                // Extension matching is case-insensitive, so a.EMAIL qualifies. Only bare file
                // names are kept, so the same name can be appended to the queue, Sent and Failed
                // folders.
                var queue = Directory.EnumerateFiles(MessageQueue).Where(x => extensions.Any(ext => ext.ToLower() == Path.GetExtension(x).ToLower())).Select(Path.GetFileName).ToList();
                
                Log.Info("Files in queue: " + queue.Count);
                foreach (var item in queue)
                {
                    // The pause file is checked again before each file, so creating it mid-run
                    // stops processing after the current file.
                    if (File.Exists(MessageQueue + "~pause.txt")) break;
                    var stopWatch = new Stopwatch();
                    stopWatch.Start();
                    var success = false;
                    try
                    {
                        string message = File.ReadAllText(MessageQueue + item);
                        // A command is recognised only when the text starts with {"command":
                        // compared in lowercase. Leading whitespace therefore makes a command file
                        // be parsed as an e-mail.
                        if (message.ToLower().StartsWith("{\"command\":"))
                        {
                            //Execute a command: {command:xxx, parameters[{},{}]}                            
                            var command = JsonConvert.DeserializeObject<ReflectionCommand>(message);
                            // The stamp is written back to the file before the command runs. If
                            // the command then throws, the copy moved to Failed carries this
                            // LastExecution value.
                            command.Parameters[0]["LastExecution"] = DateTime.Now.ToString();
                            command.Parameters[0]["LastError"] = "";
                            File.WriteAllText(MessageQueue + item, JsonConvert.SerializeObject(command));
                            var Company = command.Parameters.Where(x => x["Company"] != null).FirstOrDefault()?["Company"].ToString();
                            success = RunCommandWithParameters(command);
                        }
                        else
                        {
                            //Send Email
                            EmailMessage email = JsonConvert.DeserializeObject<EmailMessage>(message);
                            // Any folder given in the file is ignored, and attachments are always
                            // taken from the queue's attachments subfolder.
                            email.AttachmentsFolder = MessageQueue + "attachments\\";
                            EmailHandler emailHandler = new EmailHandler();
                            success = emailHandler.SendEmail(email);
                        }                      

                        // When success is false and no exception was thrown, the file is neither
                        // moved nor logged as an error.
                        if(success)
                        {
                            var filedest = MessageQueue + "\\Sent\\";
                            Directory.CreateDirectory(filedest);
                            // File.Move fails when the destination exists, so an older file with
                            // the same name is deleted first and the latest copy wins.
                            if (File.Exists(filedest + item)) File.Delete(filedest + item);
                            //Move file to sent folder                            
                            File.Move(MessageQueue + item, filedest + item);
                        }
                    }
                    catch (Exception ex)
                    {
                        var filedest = MessageQueue + "\\Failed\\";
                        Directory.CreateDirectory(filedest);
                        if (File.Exists(filedest + item)) File.Delete(filedest + item);
                        File.Move(MessageQueue + item, filedest + item);
                        // The .err file is written next to the failed file and shares its name
                        // without the extension. For example, x.wapp produces x.err.
                        File.WriteAllText(filedest + Path.GetFileNameWithoutExtension(item) + ".err", ex.ToString());
                        Log.Error("Error " + ex);
                    }
                    finally
                    {
                        // The elapsed time is logged on success, failure and the no-op false case
                        // alike.
                        stopWatch.Stop();
                        Log.Info("Completed processing of file " + item + " in " + stopWatch.Elapsed.ToString());
                    }
                }

            }
        }

        /// <summary>
        /// Type.GetType needs an assembly-qualified name unless the type is in the calling assembly
        /// or mscorlib. The type must be a class in the same namespace as SendWhatsappMessage and
        /// expose a public static Execute returning bool.
        /// </summary>
        private bool RunCommandWithParameters(ReflectionCommand command)
        {
            var type = Type.GetType(command.Command);
            var handlerNamespace = typeof(global::Reflection.Commands.SendWhatsappMessage).Namespace;
            if (type == null || !type.IsClass || type.Namespace != handlerNamespace)
                throw new InvalidOperationException("Unknown command handler: " + command.Command);
            var method = type.GetMethod("Execute", BindingFlags.Static | BindingFlags.Public);
            if (method == null || method.ReturnType != typeof(bool))
                throw new InvalidOperationException("Command handler has no Execute method: " + command.Command);
            var prms = method.GetParameters();
            var result = false;
            // A parameterised Execute gets the converted parameters as its only argument. If its
            // parameter type does not accept what ToDictionary returns, Invoke throws and the file
            // goes to Failed.
            if (prms.Length != 0)
            {
                var parms = new object[] { command.Parameters.ToDictionary() };
                // For a static method the target passed to Invoke is ignored.
                result = (bool)method.Invoke(type, parms);
            }
            else
                result = (bool)method.Invoke(type, null); //Run function without parameters.                                        
            return result;
        }
    }
}
