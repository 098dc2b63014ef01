/*
 * Runs configured background tasks as a Windows service through Topshelf. Task settings are read
 * once at startup. Each setting gets a Trigger, and its named type is loaded from its assembly by
 * reflection and constructed with that trigger and a log file. Entries that fail are traced and
 * skipped. The surviving list goes to TaskService, which Topshelf starts and stops with the
 * service.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using Tasks.Base;
using Tasks.Configuration;
using Topshelf;
using TaskService = Tasks.TaskService;

namespace Tasks.Service
{

    class Program
    {
        /// <summary>
        /// An app setting that is missing or empty falls back to the literal, so with no
        /// "ServiceName" key the service registers as "Tasks.Service".
        /// </summary>
        public static readonly string serviceName = !String.IsNullOrEmpty(ConfigurationManager.AppSettings["ServiceName"]) ? ConfigurationManager.AppSettings["ServiceName"] : "Tasks.Service";
        public static readonly string displayName = !String.IsNullOrEmpty(ConfigurationManager.AppSettings["DisplayName"]) ? ConfigurationManager.AppSettings["DisplayName"] : "Tasks.Service";
        public static readonly string description = !String.IsNullOrEmpty(ConfigurationManager.AppSettings["Description"]) ? ConfigurationManager.AppSettings["Description"] : "default value";
        
        public static void Main(string[] args)
        {
            Trace.WriteLine("Background Services started");
            // Tasks are built before Topshelf runs, and the lambda below captures this one list
            // for the TaskService it constructs.
            var tasks = LoadTasksFromApplicationConfig();


            HostFactory.Run(x =>
            {
                x.Service<TaskService>(s =>
                {
                    s.ConstructUsing(name => new TaskService(tasks));
                    s.WhenStarted(tc => tc.Start());
                    s.WhenStopped(tc => tc.Stop());
                });
                x.RunAsLocalSystem();

                x.SetServiceName(serviceName);
                x.SetDisplayName(displayName);
                x.SetDescription(description);
                
            });
        }

        private static List<TaskBase> LoadTasksFromApplicationConfig()
        {
            Trace.WriteLine("Loading Tasks From Application Config");
            var workers = new List<TaskBase>();
            List<BackgroundTaskSetting> taskSettings = BackgroundTaskSettings.Load();

            foreach (var backgroundTaskSetting in taskSettings)
            {
                // Each setting has its own try, so one bad entry is traced and skipped while the
                // rest still load.
                try
                {
                    Trace.WriteLine("Loading Task: " + backgroundTaskSetting.Type);
                    Trigger trigger = _GetTriggerFromBackgroundTaskSetting(backgroundTaskSetting);
                    Trace.WriteLine("Got Trigger: " +trigger.ToString());

                    Assembly taskAssembly = Assembly.Load(backgroundTaskSetting.Assembly);
                    Trace.WriteLine("Got Assembly: " +taskAssembly.ToString());
                    Type baseTaskType = taskAssembly.GetType(backgroundTaskSetting.Type);
                    Trace.WriteLine("Got baseTaskType: " + (baseTaskType != null ? baseTaskType.FullName : "null"));

                    var logFile = new FileInfo(backgroundTaskSetting.LogFilePath);
                    Trace.WriteLine("Invoking Task: " + backgroundTaskSetting.Type);
                    // A null type is only traced here; the CreateInstance call then throws and the
                    // catch below skips the entry.
                    if(baseTaskType == null)
                        Trace.WriteLine("baseTaskType is null for assembly");
                    // The task type needs a public constructor taking (Trigger, FileInfo), or
                    // CreateInstance throws; a type not derived from TaskBase fails at the cast.
                    object taskInstance = Activator.CreateInstance(baseTaskType, trigger,
                        logFile);
                    TaskBase backgroundTask = (TaskBase) taskInstance;

                    workers.Add(backgroundTask);
                }
                catch (Exception ex)
                {
                    Trace.WriteLine("Unable to start task of type: " + backgroundTaskSetting.Type + ". Reason " + ex.ToString());
                }

            }      

            return workers;
        }

        /// <summary>
        /// Flags are checked in fixed order and the first true one wins, so a setting marked both
        /// Daily and Loop becomes daily; with none set the exception lands in the caller's catch.
        /// </summary>
        private static Trigger _GetTriggerFromBackgroundTaskSetting(BackgroundTaskSetting backgroundTaskSetting)
        {
            if (backgroundTaskSetting.WhenServiceStarts)
            {
                return Trigger.WhenServiceStarts();
            }
            else if (backgroundTaskSetting.Daily)
            {
                return Trigger.Daily(backgroundTaskSetting.DailyHour, backgroundTaskSetting.DailyMinute);
            }
            else if (backgroundTaskSetting.Weekly)
            {
                // The stored integer maps straight onto DayOfWeek, where 0 is Sunday and 6 is
                // Saturday.
                return Trigger.Weekly((DayOfWeek)backgroundTaskSetting.WeeklyDayOfWeek, backgroundTaskSetting.WeeklyHour,
                    backgroundTaskSetting.WeeklyMinute);
            }
            else if (backgroundTaskSetting.Loop)
            {
                // Only seconds are given and TimeSpan normalizes them, so 90 yields an interval of
                // 1 minute 30 seconds.
                return Trigger.Loop(new TimeSpan(0, 0, backgroundTaskSetting.LoopTimeSpanSeconds));
            }
            else
            {
                throw new NotImplementedException();
            }

        }
    }
}
