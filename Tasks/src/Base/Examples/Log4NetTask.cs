/*
 * Example task that writes one entry at each of the Info, Warn, Error and Fatal levels, once
 * without an exception and once with one.
 */
using log4net;
using System;
using System.IO;

namespace Tasks.Base.Examples
{
    public class Log4NetTask:TaskBase
    {
        /// <summary>
        /// The fixed name and description go to TaskBase along with the trigger and the log file
        /// given by the caller.
        /// </summary>
        public Log4NetTask(Trigger trigger, FileInfo logFile):base("Log4NetTask", "Shows the different log4net implementations.", trigger, logFile)
        {
        }

        public override void Execute()
        {
            Log.Info("This is an 'Info' log.");
            Log.Info("This is an 'Info' log with an Exception.", new Exception("This is the 'Info' exception."));
            Log.Warn("This is an 'Warn' log.");
            Log.Warn("This is an 'Warn' log with an Exception.", new ArgumentNullException("This is the 'Warn' exception."));
            Log.Error("This is an 'Error' log.");
            Log.Error("This is an 'Error' log with an Exception.", new ArgumentOutOfRangeException("This is the 'Error' exception."));
            Log.Fatal("This is an 'Fatal' log.");
            Log.Fatal("This is an 'Fatal' log with an Exception.", new ArrayTypeMismatchException("This is the 'Fatal' exception."));
        }
    }
}
