namespace Tasks.Interfaces
{
    /// <summary>
    /// A scheduled job as the service sees it; TaskBase is its implementation.
    /// </summary>
    public interface ITaskBase
    {
    }
}
