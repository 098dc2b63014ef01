/*
 * Owns one TaskController for each task, plus a TaskLog; Start and Stop are passed on to every
 * controller.
 */
using Tasks.Base;
using System;
using System.Collections.Generic;
using Tasks.Logs;

namespace Tasks
{
    public class TaskService : IDisposable
    {
        private List<TaskController> _taskControllers = new List<TaskController>();
        /// <summary>
        /// Created along with the service, so the minute-by-minute drain of the status queue begins
        /// at construction, before Start is called.
        /// </summary>
        private TaskLog _taskLog = new TaskLog();
        public TaskService(List<TaskBase> taskBases)
        {
            foreach(var taskBase in taskBases)
            {
                _taskControllers.Add(new TaskController(taskBase));
            }
        }

        public void Start()
        {
            foreach (var taskController in _taskControllers)
            {
                taskController.Start();
            }
        }

        public void Stop()
        {
            foreach (var taskController in _taskControllers)
            {
                taskController.Stop();
            }            
        }

        public void Dispose()
        {
            foreach (var taskController in _taskControllers)
            {
                taskController.Dispose();
            }
            // Disposed after the controllers, so the entries they have queued, including the
            // Completed entries from Stop, are written in the final drain.
            _taskLog.Dispose();

        }
    }
}
