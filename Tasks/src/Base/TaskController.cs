/*
 * Runs one task on a timer built from its trigger and reports each run's status to TaskLog's
 * shared queue. Start creates the timer. Each tick takes the lock without waiting, so a tick that
 * arrives while Execute is still running is skipped, not queued. A run enqueues Runing, then
 * Completed, or Stopped with an e-mail request if Execute throws. Stop and Dispose set the stop
 * flag, dispose the timer and wait up to STOP_TIMEOUT_SECONDS for a run in progress.
 */
using System;
using Tasks.Logs;
using System.Collections.Concurrent;
using log4net;
using System.Threading;

namespace Tasks.Base
{
    public class TaskController : IDisposable
    {
        public const int STOP_TIMEOUT_SECONDS = 120;
        private TaskBase _task;
        private System.Threading.Timer _clock;
        private readonly Object _lockObject = new Object();
        private System.Threading.TimerCallback _timerCallback;



        public TaskController(TaskBase task)//构造函数
        {
            _task = task;
            _timerCallback = new System.Threading.TimerCallback(_timerTick);
        }


        /// <summary>
        /// Must be called before Stop or Dispose, since both of them dispose the timer created
        /// here.
        /// </summary>
        public void Start()
        {
            _clock = _task.StartTrigger.GetTimer(_timerCallback);
        }

        public void Stop()
        {
            _task._shouldStop = true;
            _clock.Dispose();
            // Waits up to STOP_TIMEOUT_SECONDS for a running Execute, and carries on whether or
            // not the lock was taken; a lock taken here is let go, so Dispose does not wait on it.
            if (Monitor.TryEnter(_lockObject, (int)TimeSpan.FromSeconds(STOP_TIMEOUT_SECONDS).TotalMilliseconds))
                Monitor.Exit(_lockObject);
            _task._shouldStop = true;
            // A Completed entry is queued on every Stop, even when no run has taken place.
            TaskLog.TaskStatusLogsQueue.Enqueue(new TaskStatusLogs()
            {
                State = TaskStatusLogs.CurrentState.Completed,
                TaskName = _task.Name,
                SendEmail = false
            });
        }


        private void _timerTick(object argument)
        {
            // Ticks that fire after a stop request return before taking the lock.
            if (_task.ShouldStop)
            {
                return;
            }
            if (Monitor.TryEnter(_lockObject))
            { 
                try
                {
                    TaskLog.TaskStatusLogsQueue.Enqueue(new TaskStatusLogs()
                    {
                        State = TaskStatusLogs.CurrentState.Runing,//正在运行
                        TaskName = _task.Name,
                        SendEmail = false
                    });                        
                    _task.Execute();
                    TaskLog.TaskStatusLogsQueue.Enqueue(new TaskStatusLogs()
                    {
                        State = TaskStatusLogs.CurrentState.Completed,
                        TaskName = _task.Name,
                        SendEmail = false
                    });
                }
                catch (Exception exception)
                {
                    
                        // The exception goes to the task's own log at Fatal level, and the Stopped
                        // entry below carries SendEmail, which makes TaskLog send an e-mail.
                        _task.Log.Fatal("Unhandled exception encountered", exception);

                    _task._shouldStop = false;
                    TaskLog.TaskStatusLogsQueue.Enqueue(new TaskStatusLogs()
                    {
                        State = TaskStatusLogs.CurrentState.Stopped,//意外停止
                        TaskName = _task.Name,
                        SendEmail = true
                    });
                }
                finally
                {
                    // Released in finally so that a failed run blocks neither later ticks nor the
                    // wait in Stop.
                    Monitor.Exit(_lockObject);
                }
            }
        }

        public void Dispose() {

            _task._shouldStop = true;
            _clock.Dispose();
            Monitor.TryEnter(_lockObject, (int)TimeSpan.FromSeconds(STOP_TIMEOUT_SECONDS).TotalMilliseconds);

        }
    }
}
