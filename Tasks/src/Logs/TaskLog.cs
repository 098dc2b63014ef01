/*
 * Collects task status changes in a static queue and writes them to the TasksDatabase database in
 * batches. TaskController enqueues entries from timer threads, and a timer here drains the queue
 * one minute after construction and every minute after that, over one open connection. A Runing
 * entry creates a status row through the CreateTaskStatus procedure. Stopped and Completed entries
 * update the row by task name, and may first send a failure e-mail. Dispose stops the timer and
 * drains one last time, so entries queued during shutdown are still written.
 */
using System;
using System.Collections.Concurrent;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Net;
using System.Net.Mail;
using System.Threading;

namespace Tasks.Logs
{
    public class TaskLog : IDisposable
    {
        /// <summary>
        /// Static, so every TaskLog and every controller share one queue; ConcurrentQueue lets
        /// timer threads enqueue without locking.
        /// </summary>
        public static ConcurrentQueue<TaskStatusLogs> TaskStatusLogsQueue = new ConcurrentQueue<TaskStatusLogs>();

        /// <summary>
        /// Static like the queue, so only one drain runs at a time across all instances.
        /// </summary>
        private static readonly object _DequeueToDbLockObject = new object();
        private Timer _clock;

        public TaskLog()
        {
            _clock = new Timer(new TimerCallback(_DequeueToDb));
            TimeSpan firstOccursIn = new TimeSpan(0, 0, 60);
            TimeSpan thereAfterRecursEvery = new TimeSpan(0, 0, 60);
            _clock.Change(firstOccursIn, thereAfterRecursEvery);
        }

        private void _DequeueToDb(object state)
        {
            // Skips the tick when the queue is empty or another drain holds the lock; Count is
            // checked first, so an empty queue opens no connection.
            if (TaskStatusLogsQueue.Count > 0 && Monitor.TryEnter(_DequeueToDbLockObject))
            {
                try
                {
                    // A missing TasksDatabase entry or a failed Open throws before anything is
                    // dequeued; the catch below writes it to debug output, and the entries wait
                    // for the next tick.
                    using (SqlConnection sqlConnection = new SqlConnection(ConfigurationManager.ConnectionStrings["TasksDatabase"].ConnectionString))
                    {
                        sqlConnection.Open();
                        TaskStatusLogs taskStatusLog;
                        // Written in the order queued; an entry that fails is left out and the
                        // drain goes on with the next.
                        while (TaskStatusLogsQueue.TryDequeue(out taskStatusLog))
                        {
                            _SaveTaskLogToDb(sqlConnection, taskStatusLog);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Debug.WriteLine("Error calling DequeueToDb " + ex.ToString());
                }
                finally
                {
                    Monitor.Exit(_DequeueToDbLockObject);
                }
            }
        }

        private bool _SaveTaskLogToDb(SqlConnection sqlConnection, TaskStatusLogs taskStatusLog)
        {
            // Runing creates a row; every other state updates the existing one.
            if (taskStatusLog.State == TaskStatusLogs.CurrentState.Runing)
            {
                return _CreateTaskLog(sqlConnection, taskStatusLog.TaskName);
            }
            else
            {
                return _UpdateTaskLog(sqlConnection, taskStatusLog.TaskName, taskStatusLog.State, taskStatusLog.SendEmail);
            }
        }

        private bool _CreateTaskLog(SqlConnection con, string taskName)
        {
            try
            {
                using (SqlCommand sqlCommand = new SqlCommand("CreateTaskStatus", con))
                {
                    sqlCommand.CommandType = CommandType.StoredProcedure;
                    sqlCommand.Parameters.Add("@TaskName", SqlDbType.VarChar).Value = taskName;
                    sqlCommand.ExecuteNonQuery();
                    return true;
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine("BackGroundTask failed to CreateTaskLog for task " + taskName + ex.ToString());
                return false;
            }
        }

        private bool _UpdateTaskLog(SqlConnection sqlConnection, string taskName, TaskStatusLogs.CurrentState state, bool emailLog)
        {
            try
            {
                // In the shown code only the Stopped entry from a failed run has SendEmail set.
                if (emailLog)
                {
                    EmailLog(taskName, sqlConnection);
                }
                // Every row with this TaskName gets the stop time from the database clock and the
                // state as its enum number (Stopped 0, Completed 2).
                string cmdText = "Update [dbo].[BackGroundTaskStatus] SET DateStopped=GETDATE() , [CurrentStates]=@CurrentStates WHERE TaskName=@TaskName";
                SqlCommand cmd = new SqlCommand(cmdText, sqlConnection);
                cmd.CommandType = CommandType.Text;
                cmd.Parameters.AddWithValue("@TaskName", taskName);
                cmd.Parameters.AddWithValue("@CurrentStates", (int)state);
                cmd.ExecuteScalar();
                return true;
            }
            catch (Exception ex)
            {
                Debug.WriteLine("BackGroundTask failed to UpdateTaskLog for task " + taskName + ex.ToString());
                return false;
            }
        }

        private void EmailLog(string taskName, SqlConnection sqlConnection)
        {
            // A failed e-mail is only written to debug output, so the status row is still updated.
            try
            {
                // Host, port, sender, recipient and credentials all come from appSettings; a
                // missing or non-numeric SMTPPort makes int.Parse throw into the catch.
                using (SmtpClient smtpClient = new SmtpClient(ConfigurationManager.AppSettings["SMTPHost"], int.Parse(ConfigurationManager.AppSettings["SMTPPort"])))
                using (MailMessage mailMessage = new MailMessage(ConfigurationManager.AppSettings["TaskLogEmailFrom"], ConfigurationManager.AppSettings["TaskLogEmailTo"]))
                {
                    smtpClient.EnableSsl = true;
                    smtpClient.Credentials = new NetworkCredential(ConfigurationManager.AppSettings["SMTPUsername"], ConfigurationManager.AppSettings["SMTPPassword"]);
                    mailMessage.Subject = "BackGroundTask " + taskName + " failed";
                    mailMessage.Body = "BackGroundTask " + taskName + " stopped on an unhandled exception at " + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + ". Its log file holds the exception.";
                    smtpClient.Send(mailMessage);
                }
            }
            catch (Exception ex)
            {
                Debug.WriteLine("BackGroundTask failed to EmailLog for task " + taskName + ex.ToString());
            }
        }

        public void Dispose()
        {
            _clock.Dispose();
            // Waits up to 120 seconds for a drain already running, then drains once more; the
            // inner TryEnter succeeds because Monitor locks are reentrant on the same thread.
            if (Monitor.TryEnter(_DequeueToDbLockObject, (int) (new TimeSpan(0, 0, 120).TotalMilliseconds)))
            {
                _DequeueToDb(new object());
                Monitor.Exit(_DequeueToDbLockObject);
            }
        }
    }
}
