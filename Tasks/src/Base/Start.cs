namespace Tasks.Base
{
    /// <summary>
    /// How a Trigger schedules its task.
    /// </summary>
    public enum Start
    {
        WhenServiceStarts,
        Daily,
        Weekly,
        Loop
    }
}
