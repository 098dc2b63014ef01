/*
 * Makes one pass over the SQL Executer queue folder. It deletes leftover .err files, then, unless
 * a ~pause.txt file is present, takes each .djc or .sql file in turn: it parses the JSON as a
 * ReflectionCommand, stamps the run time and clears the last error in the first parameter object,
 * saves that back and runs the named command through reflection. A true result moves the file to
 * ~Completed unless MoveOnCompletion says otherwise; an exception records the error in the file
 * and moves it to ~Failed unless MoveOnFail is false. The pause file is checked again before each
 * file, so a pass can stop partway.
 */
using Reflection.Models;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using Tasks.Base;


namespace SQLExecuter.Tasks
{
    public class ProcessFiles : TaskBase
    {
        public ProcessFiles(Trigger trigger, FileInfo logFile) : base("Process the SQL Executer queue", "Performs processing of the SQL Executer queue.", trigger, logFile)
        {
            Log.Info("Process the SQL Executer queue");
            Log.Debug(string.Format("Parameter 'trigger' is '{0}'", trigger.ToString()));
        }

        public override void Execute()
        {
            Log.Info("Processing the SQL Executer queue");
            string digitiserQueue = Models.QueueLocations.Digitiser;
            string queue = Models.QueueLocations.SQLExecuterQueue;

            // Creating both folders first keeps the enumerations below from failing on a fresh
            // setup; the call does nothing when a folder exists.
            Directory.CreateDirectory(digitiserQueue);
            Directory.CreateDirectory(queue);

            //delete the old errors
            Directory.EnumerateFiles(queue, "*.err").ToList().ForEach(x => File.Delete(x));
            if (!File.Exists(queue + "~pause.txt"))
            {
                string[] extensions = { ".djc", ".sql" };
                // Extensions match case-insensitively, and the names are collected into a list
                // before the loop so that moving files does not disturb the enumeration.
                List<string> files = Directory.EnumerateFiles(queue).Where(x => extensions.Any(ext => ext.ToLower() == Path.GetExtension(x).ToLower())).Select(Path.GetFileName).ToList();
                Log.Info("Files in queue: " + files.Count.ToString());
                foreach (string file in files)
                {
                    //check the queue hasn't been paused
                    if (File.Exists(queue + "~pause.txt"))
                    {
                        //stop processing this queue, will continue on the next task cycle
                        break;
                    }

                    //Stopwatch for how long this takes
                    Stopwatch stopwatch = new Stopwatch();
                    stopwatch.Start();
                    // Declared outside the try so the catch can still write back whatever was
                    // parsed; it becomes null if the file's JSON is null, which the catch handles.
                    ReflectionCommand command = new ReflectionCommand();
                    try
                    {
                        Log.Info("Processing file " + file);
                        string fileText = File.ReadAllText(queue + file);
                        command = Newtonsoft.Json.JsonConvert.DeserializeObject<ReflectionCommand>(fileText);
                        // A file whose parameter array is empty or absent throws here and is moved
                        // to ~Failed unchanged.
                        command.Parameters[0]["LastExecution"] = DateTime.Now.ToString();
                        command.Parameters[0]["LastError"] = "";
                        // Saving the stamp before running leaves a record of the attempt on disk
                        // even if the command never returns.
                        File.WriteAllText(queue + file, Newtonsoft.Json.JsonConvert.SerializeObject(command));

                        bool success =  RunCommand(command);

                        if (success)
                        {
                            bool moveOnCompletion = true;

                            // The flag may sit in any parameter object; a value that bool.TryParse
                            // rejects sets it false, which leaves the file queued.
                            if (command.Parameters.ToDictionary().ContainsKey("MoveOnCompletion"))
                                bool.TryParse(command.Parameters.ToDictionary()["MoveOnCompletion"], out moveOnCompletion);

                            // With MoveOnCompletion false the file stays in the queue and is run
                            // again on the next cycle, as does a file whose command returns false.
                            if (moveOnCompletion)
                            {
                                string completedQueue = queue + @"\~Completed\";
                                Directory.CreateDirectory(completedQueue);
                                // File.Move fails when the target exists, so an older copy is
                                // removed first.
                                if (File.Exists(completedQueue + file)) File.Delete(completedQueue + file);
                                File.Move(queue + file, completedQueue + file);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // MoveOnFail is read from the first parameter object and written back, so
                        // the saved file records the value used. A file that holds no command with
                        // a parameter object is moved as it is.
                        bool moveOnFail = true;
                        if (command?.Parameters != null && command.Parameters.Count > 0)
                        {
                            if (command.Parameters[0]["MoveOnFail"]!=null)  moveOnFail = (bool) command.Parameters[0]["MoveOnFail"];

                            command.Parameters[0]["LastError"] = ex.ToString();
                            command.Parameters[0]["MoveOnFail"] = moveOnFail;

                            File.WriteAllText(queue + file, Newtonsoft.Json.JsonConvert.SerializeObject(command));
                        }

                        if (moveOnFail)
                        {
                            Directory.CreateDirectory(queue + "~Failed");
                            if (File.Exists(queue + "~Failed\\" + file)) File.Delete(queue + "~Failed\\" + file);
                            File.Move(queue + file, queue + "~Failed\\" + file);
                        }

                        Log.Error("Error " + ex.ToString());
                    }
                    finally
                    {
                        stopwatch.Stop();
                        // Runs on both paths, so every processed file logs its elapsed time.
                        Log.Info("Completed processing of file " + file + " in " + stopwatch.Elapsed.ToString());
                    }
                }
            }
            else
            {
                Log.Info("Queue paused");
            }
            Log.Info("Finished processing the SQL Executer queue");   
        }

        /// <summary>
        /// Resolves the command's type by name, so Type.GetType must find it in the executing
        /// assembly or the core library unless the name is assembly-qualified. A public static
        /// Execute that takes parameters receives all parameter objects flattened into one
        /// dictionary, and one without parameters receives nothing. Any exception, including a null
        /// type from an unknown name, reaches the caller's catch.
        /// </summary>
        private bool RunCommand(ReflectionCommand command)
        {
            Type type = Type.GetType(command.Command);
            MethodInfo method = type.GetMethod("Execute", BindingFlags.Public | BindingFlags.Static);
            var parameters = method.GetParameters();
            bool success = false;
            if (parameters.Length > 0)
            {
                object[] parms = new object[1] { command.Parameters.ToDictionary() };
                success = (bool)method.Invoke(type, parms);
            }
            else
            {
                success = (bool)method.Invoke(type, null);
            }
            return success;
            
        }
    }
}
