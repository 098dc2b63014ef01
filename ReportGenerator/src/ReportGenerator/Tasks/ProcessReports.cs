/*
 * Works through the report generator queue folder. It first clears old .err files, then for each
 * .rgf file deserializes a ReflectionCommand, stamps its first parameter object, runs the named
 * command by reflection and writes the file back. A "~pause.txt" file in the queue stops
 * processing before the loop or between files. A command returning true gets today's date as
 * LastSent, which EmailReport checks to skip a second send that day. A file whose processing
 * throws is moved to a Failed folder under the digitiser folder, with its exception text beside
 * it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using Newtonsoft.Json;
using Tasks.Base;
using QueueLocations;
using Reflection.Models;

namespace ReportGenerator.Tasks
{
    public class ProcessReports : TaskBase
    {
        #region "Constructors"
        /// <summary>
        /// Parameterised class constructor.
        /// </summary>
        /// <param name="trigger">Which object triggered this execution of the task.</param>
        /// <param name="logFile">The log file for this invocation of the task.</param>
        public ProcessReports(Trigger trigger, FileInfo logFile) : base("Process the report generator queue", "Performs processing of the report generator queue.", trigger, logFile)
        {
            Log.Info("Process the report generator queue");
            Log.Debug(string.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }
        #endregion
        #region "Execute"
        /// <summary>
        /// Execute the task.
        /// </summary>
        public override void Execute()
        {
            Log.Info("Processing the report generator queue");

            var digitiserReceiveFolder = Locations.Digitiser;
            string queue = Locations.ReportGeneratorQueue;

            // Paths below are built by concatenation, so the Locations values need a trailing
            // directory separator.
            Directory.CreateDirectory(queue);

            var deleteExtensions = new string[] { ".err" };
            // Only .err files in the queue are removed, matched case-insensitively; those written
            // to the Failed folder are kept.
            Directory.EnumerateFiles(queue).Where(x => deleteExtensions.Any(ext => ext.ToLower() == Path.GetExtension(x).ToLower())).ToList().ForEach(x => File.Delete(x));

            if (!File.Exists(queue + "~pause.txt"))
            {
                string[] extensions = new string[] { ".rgf" };
                // Names are captured once before the loop, so files added during the run wait for
                // the next execution.
                List<string> fileNames = Directory.EnumerateFiles(queue).Where(x => extensions.Any(ext => ext.ToLower() == Path.GetExtension(x).ToLower())).Select(Path.GetFileName).ToList();
                Log.Info("Files in queue: " + fileNames.Count.ToString());
                foreach (string item in fileNames)
                {
                    if (File.Exists(queue + "~pause.txt"))
                    {
                        break;
                    }
                    var jobTimer = new Stopwatch();
                    jobTimer.Start();
                    ReflectionCommand command;
                    try
                    {
                        string jsonString = System.IO.File.ReadAllText(queue + item);
                        command = JsonConvert.DeserializeObject<ReflectionCommand>(jsonString);
                        // Parameters[0] must be a JSON object; LastExecution and a cleared
                        // LastError are saved before running, so the file records the attempt even
                        // if the command throws.
                        command.Parameters[0]["LastExecution"] = DateTime.Now.ToString();
                        command.Parameters[0]["LastError"] = "";
                        File.WriteAllText(queue + item, JsonConvert.SerializeObject(command));
                        bool sent = RunCommandWithParameters(command);
                        if (sent)
                        {
                            // Uses the same short-date format that EmailReport compares LastSent
                            // against.
                            command.Parameters[0]["LastSent"] = DateTime.Now.ToShortDateString();
                            File.WriteAllText(queue + item, JsonConvert.SerializeObject(command));
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any error, such as bad JSON, an unknown command type, a missing
                        // parameter or a failed query, moves the file out of the queue so it is
                        // not retried each run; an older failed copy with the same name is deleted
                        // first because File.Move does not overwrite.
                        Directory.CreateDirectory(digitiserReceiveFolder + "Failed");
                        if (System.IO.File.Exists(digitiserReceiveFolder + "Failed\\" + item))
                            System.IO.File.Delete(digitiserReceiveFolder + "Failed\\" + item);

                        System.IO.File.Move(queue + item, digitiserReceiveFolder + "Failed\\" + item);                        
                        // The .err file shares the job's base name, so "daily.rgf" gets
                        // "daily.err".
                        System.IO.File.WriteAllText(digitiserReceiveFolder + "Failed\\" + System.IO.Path.GetFileNameWithoutExtension(item) + ".err", ex.ToString());
                        Log.Error("Error " + ex.ToString());
                    }
                    finally
                    {
                        jobTimer.Stop();                        
                        Log.Info("Completed processing of file " + item + " in " + jobTimer.Elapsed.ToString());
                    }
                }
            }
            else
            {
                Log.Info("Queue paused");
            }
            Log.Info("Finished processing the digitiser queue");
        }

        private bool RunCommandWithParameters(ReflectionCommand command)
        {
            // A name with no assembly part is looked up in this assembly and the core library; an
            // unknown name gives null, and the next line throws, sending the file to Failed.
            Type type = Type.GetType(command.Command);

            // Command classes need a public static Execute that returns bool.
            MethodInfo method = type.GetMethod("Execute", BindingFlags.Static | BindingFlags.Public);
            var methodParameters = method.GetParameters();
            bool sent = false;
            // A method with parameters gets exactly one argument, the merged dictionary of every
            // parameter object's properties.
            if (methodParameters.Length > 0)
            {
                object[] parameters = new object[1];
                parameters[0] = command.Parameters.ToDictionary();
                // Invoke ignores its first argument for static methods.
                sent = (bool)method.Invoke(type, parameters);
            }
            else
                sent = (bool)method.Invoke(type, null);
            return sent;
        }
        #endregion        
    }
}
