/*
 * Tests TaskLog's database logging: status rows in BackGroundTaskStatus, log rows in Log, and a
 * failure email that arrives in a mail folder. Forget deletes earlier rows for the given task
 * names so counts start at zero. Drain pushes entries onto the static TaskStatusLogsQueue and
 * disposes a new TaskLog, which writes them out on the calling thread. The asserts read
 * CurrentStates as 1 after a Runing entry and 2 after Completed. A run through TaskService leaves
 * a single row per task, and a failed run leaves 0.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml.Linq;
using log4net.Core;
using Tasks.Base;
using Tasks.Base.Examples;
using Tasks.Logs;
using Xunit;

// TaskLog's queue is static: tests that fill or drain it must not run side by side.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Tasks.Tests
{
    /// <summary>A task of the test assembly whose every run throws.</summary>
    public class FailingTask : TaskBase
    {
        /// <summary>
        /// Static so the test can wait on it; it is set before the throw, so a signal means Execute
        /// was reached.
        /// </summary>
        public static readonly ManualResetEventSlim Ran = new ManualResetEventSlim();

        public FailingTask(Trigger trigger, FileInfo logFile) : base("FailingTask", "Throws on every run.", trigger, logFile) { }

        public override void Execute()
        {
            Ran.Set();
            throw new InvalidOperationException("FailingTask fails on purpose.");
        }
    }

    /// <summary>Needs the SQL Server stand-in and the SMTP server (.ci/servers).</summary>
    public class TaskLogTests
    {
        /// <summary>
        /// The mail server's folder of newly delivered mails.
        /// </summary>
        private const string Mailbox = "/var/mail/backend/mailbox/new";

        /// <summary>
        /// Returns the first column of every row; DELETE statements come back as an empty list.
        /// </summary>
        private static List<object> Query(string sql, params string[] names)
        {
            using (var connection = new SqlConnection(ConfigurationManager.ConnectionStrings["TasksDatabase"].ConnectionString))
            using (var command = new SqlCommand(sql, connection))
            {
                connection.Open();
                for (int i = 0; i < names.Length; i++)
                    command.Parameters.AddWithValue("@p" + i, names[i]);
                var values = new List<object>();
                using (var reader = command.ExecuteReader())
                    while (reader.Read())
                        values.Add(reader.GetValue(0));
                return values;
            }
        }

        /// <summary>
        /// Clears both the status rows and the log rows so each test counts only its own.
        /// </summary>
        private static void Forget(params string[] taskNames)
        {
            foreach (var name in taskNames)
            {
                Query("DELETE FROM [dbo].[BackGroundTaskStatus] WHERE TaskName = @p0", name);
                Query("DELETE FROM [dbo].[Log] WHERE Logger = @p0", name);
            }
        }

        private static List<object> States(string taskName)
        {
            // Ordered by Id, the list shows rows in insertion order; a one-element list means the
            // task's status row was updated in place rather than added again.
            return Query("SELECT CurrentStates FROM [dbo].[BackGroundTaskStatus] WHERE TaskName = @p0 ORDER BY Id", taskName);
        }

        private static void Drain(params TaskStatusLogs[] entries)
        {
            foreach (var entry in entries)
                TaskLog.TaskStatusLogsQueue.Enqueue(entry);
            // Dispose drains the queue once more on this thread.
            new TaskLog().Dispose();
        }

        private static TaskStatusLogs Entry(string name, TaskStatusLogs.CurrentState state)
        {
            return new TaskStatusLogs { TaskName = name, State = state };
        }

        [Fact]
        public void ARunLeavesStatusAndLogRowsAndAFailedRunItsStoppedRowAndAnEmail()
        {
            Forget("Log4NetTask", "FailingTask");
            // A second of slack before the start, so a mail written as the test begins still
            // counts.
            var since = DateTime.Now.AddSeconds(-1);
            var tasks = new List<TaskBase>
            {
                new Log4NetTask(Trigger.WhenServiceStarts(), new FileInfo("logs/Log4NetTask.log")),
                new FailingTask(Trigger.WhenServiceStarts(), new FileInfo("logs/FailingTask.log"))
            };

            // The status asserts run only after using has disposed the service.
            using (var service = new TaskService(tasks))
            {
                service.Start();
                Assert.True(FailingTask.Ran.Wait(10000));
                // Log4NetTask writes eight entries, each one a row of the log table.
                Assert.True(SpinWait.SpinUntil(() => Query("SELECT Level FROM [dbo].[Log] WHERE Logger = @p0", "Log4NetTask").Count == 8, 10000));
            }

            Assert.Equal(new object[] { 2 }, States("Log4NetTask"));
            Assert.Equal(new object[] { 0 }, States("FailingTask"));
            Assert.Contains("FailingTask fails on purpose.", (string)Query("SELECT Exception FROM [dbo].[Log] WHERE Logger = @p0 AND Level = 'FATAL'", "FailingTask").Single());
            // SpinUntil polls for up to 10 seconds; older mails in the same folder are skipped by
            // their write time.
            Assert.True(SpinWait.SpinUntil(() => new DirectoryInfo(Mailbox).GetFiles().Any(f => f.LastWriteTime >= since
                && File.ReadAllText(f.FullName).Contains("Subject: BackGroundTask FailingTask failed")), 10000));
        }

        [Fact]
        public void TheDrainWritesInQueueOrderAndGoesOnPastAFailedEntry()
        {
            // DrainFirst gets Runing then Completed; the nameless entry in between must fail
            // alone.
            Forget("DrainFirst", "DrainSecond");
            // The entry without a name fails in CreateTaskStatus (TaskName is NOT NULL).
            Drain(Entry("DrainFirst", TaskStatusLogs.CurrentState.Runing),
                Entry(null, TaskStatusLogs.CurrentState.Runing),
                Entry("DrainFirst", TaskStatusLogs.CurrentState.Completed),
                Entry("DrainSecond", TaskStatusLogs.CurrentState.Runing));

            // The queue is empty even though one entry failed.
            Assert.Empty(TaskLog.TaskStatusLogsQueue);
            // DrainFirst's two entries leave a single row reading 2, and DrainSecond still gets
            // its row after the failure.
            Assert.Equal(new object[] { 2 }, States("DrainFirst"));
            Assert.Equal(new object[] { 1 }, States("DrainSecond"));
        }

        [Fact]
        public void ADisposedTaskLogLeavesTheDrainToOtherThreads()
        {
            Forget("DrainOther");
            // This TaskLog is disposed before the other thread queues its entry, and that thread's
            // own Drain must still write it.
            new TaskLog().Dispose();
            // A background thread will not keep the test process alive if the drain hangs; Join
            // gives it 10 seconds.
            var other = new Thread(() => Drain(Entry("DrainOther", TaskStatusLogs.CurrentState.Runing))) { IsBackground = true };
            other.Start();

            Assert.True(other.Join(10000));
            Assert.Equal(new object[] { 1 }, States("DrainOther"));
        }

        [Fact]
        public void TheXmlLogLayoutWritesWellFormedXml()
        {
            var layout = new XslLayout();
            var writer = new StringWriter();
            writer.Write(layout.Header);
            // The message and the exception text contain <, > and &, which must be escaped for the
            // output to parse.
            layout.Format(writer, new LoggingEvent(typeof(TaskLogTests), null, "Tasks", Level.Error, "a < b && c > d", new InvalidOperationException("<none>")));
            writer.Write(layout.Footer);

            // The header, one event and the footer together must form one XML document with a log
            // element.
            var log = XDocument.Parse(writer.ToString()).Root.Element("log");
            Assert.Equal("a < b && c > d", log.Element("message").Value);
            Assert.Contains("InvalidOperationException: <none>", log.Element("class").Value);
        }
    }
}
