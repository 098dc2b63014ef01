/*
 * One status change of a named task, queued by TaskController and stored by TaskLog.
 */
namespace Tasks.Logs
{
    public class TaskStatusLogs
    {
        public enum CurrentState
        {
            Stopped,
            Runing,
            Completed
        }

        public CurrentState State { get; set; }
        public string TaskName { get; set; }
        public bool SendEmail { get; set; }
    }
}
