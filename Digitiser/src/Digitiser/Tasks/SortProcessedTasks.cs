/*
 * Sorts the files lying directly in the Processed folder under the configured digitiser queue into
 * per-company subfolders. Each file is parsed as a dac call, and when parsing succeeds its company
 * value names the subfolder, after a check that the resolved path stays inside Processed. Files
 * that fail to parse stay where they are, and any exception is logged without stopping the loop.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Tasks.Base;
using Digitiser.Models;

namespace Digitiser.Tasks
{
    public class SortProcessedTasks : TaskBase
    {
        /// <summary>
        /// Reads the DigitiserQueue app setting and adds a trailing backslash when it has none, so
        /// names can be joined by concatenation. A missing setting throws when the task is
        /// constructed.
        /// </summary>
        private readonly string digitiserQueue = ConfigurationManager.AppSettings["DigitiserQueue"].EndsWith(@"\")
            ? ConfigurationManager.AppSettings["DigitiserQueue"]
            : ConfigurationManager.AppSettings["DigitiserQueue"] + @"\";

        public SortProcessedTasks(Trigger trigger, FileInfo logFile) : base(
            "Sort the processed queue", "Performs the sorting of the processed queue.", trigger, logFile)
        {
            Log.Info("Sort the processed queue");
            Log.Debug($"Parameter 'trigger' is '{trigger}'");
        }

        public override void Execute()
        {
            Log.Info("Sorting the processed queue");

            // EnumerateFiles lists only the top level, so files already sorted into company
            // subfolders are not read again.
            var queueFiles = Directory.EnumerateFiles(digitiserQueue + @"\Processed").Select(Path.GetFileName).ToList();

            Log.Info("Files in queue: " + queueFiles.Count);

            foreach (var dacFile in queueFiles)
            {
                var sw = new Stopwatch();
                sw.Start();

                try
                {
                    Log.Info("Processing file " + dacFile);

                    var dacCall = new Asset { CallJson = File.ReadAllText(digitiserQueue + @"\Processed\" + dacFile) };
                    // ParseCall is used here, not ProcessCall. A false result leaves the file in
                    // Processed untouched.
                    if (dacCall.ParseCall())
                    {
                        var dacCallData = (Dictionary<string, object>)dacCall.Data["data"];
                        var processedRoot = Path.GetFullPath(digitiserQueue + @"\Processed\");
                        // GetFullPath resolves any .. in the company value, and the prefix test
                        // rejects a destination outside Processed.
                        var processedDestination = Path.GetFullPath(digitiserQueue + @"\Processed\" + dacCallData["company"] + @"\");
                        if (!processedDestination.StartsWith(processedRoot, StringComparison.OrdinalIgnoreCase))
                            throw new Exception("Invalid company folder");

                        if (!Directory.Exists(digitiserQueue + "Processed"))
                            Directory.CreateDirectory(digitiserQueue + "Processed");
                        if (!Directory.Exists(processedDestination))
                            Directory.CreateDirectory(processedDestination);
                        // File.Move throws on an existing target, so a same-named file already in
                        // the company folder is deleted first.
                        if (File.Exists(processedDestination + dacFile))
                            File.Delete(processedDestination + dacFile);

                        File.Move(digitiserQueue + @"\Processed\" + dacFile, processedDestination + dacFile);
                    }

                }
                catch (Exception ex)
                {
                    // Errors are only logged. The file stays in Processed and is tried again on
                    // the next run.
                    Log.Error("Error " + ex);
                }
                finally
                {
                    sw.Stop();

                    Log.Info($"Completed processing of file {dacFile} in {sw.Elapsed}");
                }
            }
            Log.Info("Finished processing of the queue");
        }
    }
}
