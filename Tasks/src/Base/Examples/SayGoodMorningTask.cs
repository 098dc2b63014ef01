/*
 * Example task whose run writes one line to the System.Diagnostics trace listeners, not to its
 * log; its schedule comes from the caller's trigger.
 */
using System.Diagnostics;
using System.IO;

namespace Tasks.Base.Examples
{
    public class SayGoodMorningTask:TaskBase
    {
        public SayGoodMorningTask(Trigger trigger, FileInfo logFile):base("SayGoodMorningService", "Says hello every morning at 6:00.", trigger, logFile)
        {
        }

        public override void Execute()
        {
            Trace.WriteLine("Good morning trace!");
        }
    }
}
