using System;
using System.Diagnostics;
using System.IO;

namespace Tasks.Base
{
    /// <summary>
    /// Base for scheduled jobs: each instance has a name, description, start trigger and its own
    /// log, and runs Execute through InternalExecute until it is stopped.
    /// </summary>
    public abstract class TaskBase : Logger, Interfaces.ITaskBase, IDisposable
    {

        #region Private Members

        /// <summary>
        /// Id used to identify this object
        /// </summary>
        private Guid _id = Guid.NewGuid();

        /// <summary>
        /// Indicates whether the task should stop executing.
        /// </summary>
        internal bool _shouldStop = false;

        /// <summary>
        /// Identifies the service uniquely.
        /// </summary>
        private string _name;

        /// <summary>
        /// Gives a brief summary of the service, what it does, what its requirements are, etc.
        /// </summary>
        private string _description;

        /// <summary>
        /// Specifies how the task should be started.
        /// </summary>
        private Trigger _startTrigger;

        #endregion Private Members

        #region Public Properties

        /// <summary>
        /// A new Guid is made for each instance, so two tasks with the same Name still have
        /// different Ids.
        /// </summary>
        public Guid Id { get { return _id; } }

        /// <summary>
        /// Identifies the service uniquely.
        /// </summary>
        public string Name { get { return _name; } }

        /// <summary>
        /// Gives a brief summary of the service, what it does, what its requirements are, etc.
        /// </summary>
        public string Description { get { return _description; } }

        /// <summary>
        /// Specifies how the task should be started.
        /// </summary>
        public Trigger StartTrigger { get { return _startTrigger; } }

        /// <summary>
        /// Indicates whether the task should stop executing.
        /// </summary>
        public Boolean ShouldStop { get { return _shouldStop; } }

        #endregion Public Properties

        #region Constructors

        /// <summary>
        /// This constructor is used by most implementations. The default logConversionPattern
        /// will be used.
        /// </summary>
        /// <param name="name"></param>
        /// <param name="description"></param>
        /// <param name="serviceStartTrigger"></param>
        /// <param name="logFile"></param>
        public TaskBase(
            string name,
            string description,
            Trigger serviceStartTrigger,
            FileInfo logFile)
            : base(name, logFile, "%-5level %date{yyyy-MM-dd HH:mm:ss} - %message%newline")
        {
            // The base logger constructor has already run with these arguments before these
            // checks. Empty or whitespace-only values are rejected too, with
            // ArgumentNullException.
            if (String.IsNullOrWhiteSpace(name))
                throw new ArgumentNullException("name");

            if (String.IsNullOrWhiteSpace(description))
                throw new ArgumentNullException("description");

            if (serviceStartTrigger == null)
                throw new ArgumentNullException("serviceStartTrigger");

            Trace.WriteLine(String.Format("ServiceBase {0} {1} {2}", this._name, this._id.ToString(), "ServiceBase()"));

            this._name = name;
            this._description = description;
            this._startTrigger = serviceStartTrigger;
        }

        /// <summary>
        /// This constructor is used if the log conversion pattern should be changed.
        /// </summary>
        /// <param name="name"></param>
        /// <param name="description"></param>
        /// <param name="serviceStartTrigger"></param>
        /// <param name="logFile"></param>
        /// <param name="logConversionPattern"></param>
        public TaskBase(
            string name,
            string description,
            Trigger serviceStartTrigger,
            FileInfo logFile,
            string logConversionPattern)
            : base(name, logFile, logConversionPattern)
        {
            // The base logger constructor has already run with these arguments before these
            // checks. Empty or whitespace-only values are rejected too, with
            // ArgumentNullException.
            if (String.IsNullOrWhiteSpace(name))
                throw new ArgumentNullException("name");

            if (String.IsNullOrWhiteSpace(description))
                throw new ArgumentNullException("description");

            if (serviceStartTrigger == null)
                throw new ArgumentNullException("serviceStartTrigger");

            Trace.WriteLine(String.Format("ServiceBase {0} {1} {2}", this._name, this._id.ToString(), "ServiceBase()"));

            this._name = name;
            this._description = description;
            this._startTrigger = serviceStartTrigger;
        }

        #endregion Constructors

        #region Public Members

        /// <summary>
        /// This method is used by the Service which should be supplied externally.
        /// </summary>
        public abstract void Execute();

        /// <summary>
        /// This may be called to execute this task externally.
        /// </summary>
        public void InternalExecute()
        {
            // The flag is read once, before the call. A Stop during Execute does not interrupt it,
            // so long-running work should check ShouldStop itself.
            if (!ShouldStop)
            {
                Execute();
            }
        }

        /// <summary>
        /// Stops this service.
        /// </summary>
        public void Stop()
        {
            // No public member clears this flag, so a stopped task stays stopped.
            _shouldStop = true;
        }


        /// <summary>
        /// Disposing only stops the task, so calling it more than once has the same effect as
        /// calling it once.
        /// </summary>
        public virtual void Dispose()
        {
            Stop();
        }

        #endregion Public Members
    }
}
