using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using Tasks.Base;
using Xunit;

namespace Tasks.Tests
{
    /// <summary>A task of the test assembly that only records that it ran.</summary>
    public class RecordingTask : TaskBase
    {
        public static readonly ManualResetEventSlim Ran = new ManualResetEventSlim();

        public RecordingTask(Trigger trigger, FileInfo logFile) : base("RecordingTask", "Records its run.", trigger, logFile) { }

        public override void Execute() => Ran.Set();
    }

    public class ServiceStartTests
    {
        /// <summary>Program's own loader, reading this assembly's App.config.</summary>
        internal static List<TaskBase> LoadTasksFromApplicationConfig() =>
            (List<TaskBase>)Assembly.Load("Tasks.Service").GetType("Tasks.Service.Program")
                .GetMethod("LoadTasksFromApplicationConfig", BindingFlags.NonPublic | BindingFlags.Static)
                .Invoke(null, null);

        [Fact]
        public void ConfiguredTasksLoadAndAWhenServiceStartsTaskRuns()
        {
            // The entries without a schedule flag, with an unknown type and with an empty log path are skipped.
            var tasks = LoadTasksFromApplicationConfig();
            Assert.Equal(new[] { "RecordingTask" }, tasks.Select(t => t.Name));
            Assert.Equal(Start.WhenServiceStarts, tasks[0].StartTrigger.Start);

            var service = new TaskService(tasks);
            service.Start();
            Assert.True(RecordingTask.Ran.Wait(10000));
            // The host stops the service on one thread and disposes it on another; that must not wait on the run lock.
            System.Threading.Tasks.Task.Run(() => service.Stop()).Wait();
            var disposing = Stopwatch.StartNew();
            service.Dispose();
            Assert.True(disposing.Elapsed < TimeSpan.FromSeconds(10));
        }
    }
}
