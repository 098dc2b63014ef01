using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Threading;
using Tasks.Base;
using Xunit;

namespace Tasks.Tests
{
    /// <summary>Catches SayGoodMorningTask's trace line.</summary>
    public class MorningListener : TraceListener
    {
        public readonly ManualResetEventSlim Heard = new ManualResetEventSlim();

        public override void Write(string message) { }

        public override void WriteLine(string message)
        {
            if (message == "Good morning trace!")
            {
                Heard.Set();
            }
        }
    }

    public class ServiceStartTests
    {
        /// <summary>Program's own loader, reading this assembly's App.config.</summary>
        internal static List<TaskBase> LoadTasksFromApplicationConfig()
        {
            return (List<TaskBase>)Assembly.Load("Tasks.Service").GetType("Tasks.Service.Program")
                    .GetMethod("LoadTasksFromApplicationConfig", BindingFlags.NonPublic | BindingFlags.Static)
                    .Invoke(null, null);
        }

        [Fact]
        public void ConfiguredTasksLoadAndAWhenServiceStartsTaskRuns()
        {
            // The entries without a schedule flag, with an unknown type and with an empty log path are skipped.
            var tasks = LoadTasksFromApplicationConfig();
            Assert.Equal(new[] { "SayGoodMorningService" }, tasks.Select(t => t.Name));
            Assert.Equal(Start.WhenServiceStarts, tasks[0].StartTrigger.Start);

            var listener = new MorningListener();
            Trace.Listeners.Add(listener);
            var service = new TaskService(tasks);
            service.Start();
            Assert.True(listener.Heard.Wait(10000));
            Trace.Listeners.Remove(listener);
            // The host stops the service on one thread and disposes it on another; that must not wait on the run lock.
            System.Threading.Tasks.Task.Run(() => service.Stop()).Wait();
            var disposing = Stopwatch.StartNew();
            service.Dispose();
            Assert.True(disposing.Elapsed < TimeSpan.FromSeconds(10));
        }
    }
}
