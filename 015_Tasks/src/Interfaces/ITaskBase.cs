using System;

namespace Tasks.Interfaces
{
    /// <summary>
    /// A scheduled job as the service sees it; TaskBase is its implementation.
    /// </summary>
    public interface ITaskBase
    {
        Guid Id { get; }
        string Name { get; }
        string Description { get; }
        void Execute();
        void Stop();
    }
}
