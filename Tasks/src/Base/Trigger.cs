/*
 * Describes when a task runs and turns that into the due time and period of a
 * System.Threading.Timer. The factory methods pick one of four start kinds: once at service start,
 * daily or weekly at a set hour and minute, or in a loop at a fixed interval. GetTimer measures
 * the first due time from the current local time and uses RecurTime as the period, so daily and
 * weekly triggers fire at their set time and then every 24 hours or 7 days.
 */
using System;
using System.Threading;
using Tasks.Extensions;

namespace Tasks.Base
{
    /// <summary>
    /// Determines the start time for task executions.
    /// </summary>
    public class Trigger
    {
        private Start _start = Start.WhenServiceStarts;
        private int _hour = 0;
        private int _minute = 0;
        /// <summary>
        /// Timeout.Infinite is -1 and means no repeat; WhenServiceStarts keeps this value.
        /// </summary>
        private int _recurEveryMilliseconds = Timeout.Infinite;
        private DayOfWeek _dayOfWeek = DayOfWeek.Sunday;
        /// <summary>
        /// Shared by all triggers, and used only to pick the first delay of start-up and loop
        /// triggers.
        /// </summary>
        public static Random _random = new Random();

        public Start Start //任务的种类不同，每种对应不同的实现过程
        {
            get { return _start; }
        }

        public static Trigger WhenServiceStarts()
        {
            return new Trigger { _start = Start.WhenServiceStarts };
        }


        /// <summary>
        /// Hour and minute are not checked here; a value outside 0–23 or 0–59 makes DueTime throw
        /// when it builds the DateTime.
        /// </summary>
        public static Trigger Daily(int hour, int minute)
        {
            return new Trigger { _start = Start.Daily, _hour = hour, _minute = minute, _recurEveryMilliseconds = (int)TimeSpan.FromDays(1).TotalMilliseconds };
        }

        public static Trigger Weekly(DayOfWeek dayOfWeek, int hour, int minute)
        {
            return new Trigger { _start = Start.Weekly, _dayOfWeek = dayOfWeek, _hour = hour, _minute = minute, _recurEveryMilliseconds = (int)TimeSpan.FromDays(7).TotalMilliseconds };
        }

        /// <summary>
        /// The interval is cast to int milliseconds, so it has to stay below int.MaxValue, about
        /// 24.8 days.
        /// </summary>
        public static Trigger Loop(TimeSpan runEveryTimeSpan)
        {
            return new Trigger { _start = Start.Loop, _recurEveryMilliseconds = (int)runEveryTimeSpan.TotalMilliseconds };
        }

        public TimeSpan DueTime(DateTime fromWhen)//任务开始的时间
        {
            if (_start == Start.WhenServiceStarts || _start == Start.Loop)
            {
                // A WhenServiceStarts trigger holds -1 here, so it is due at once.
                if (this._recurEveryMilliseconds <= 0)
                {
                    return TimeSpan.Zero;
                }
                // A loop trigger first runs after a random delay from half the interval up to just
                // under the full interval: for a 10-minute loop, 300000 to 599999 ms.
                return new TimeSpan(0, 0, 0, 0, _random.Next(this._recurEveryMilliseconds / 2, this._recurEveryMilliseconds));
            }
            else if (_start == Start.Daily)
            {
                DateTime today = new DateTime(fromWhen.Year, fromWhen.Month, fromWhen.Day, _hour, _minute, 0);
                // At exactly the set time the run is due immediately, with a zero delay.
                if (today >= fromWhen)
                {
                    return TimeSpan.FromTicks(today.Ticks - fromWhen.Ticks);
                }
                else
                {
                    // At 07:30 with a 06:00 trigger, today's 06:00 has passed, so the run is
                    // tomorrow at 06:00, 22.5 hours away.
                    DateTime tomorrow = today.AddDays(1);
                    return TimeSpan.FromTicks(tomorrow.Ticks - fromWhen.Ticks);
                }
            }
            else if (_start == Start.Weekly)
            {
                // For Monday 06:00 seen from Wednesday 10:00, Next moves 5 days ahead. If today is
                // the set day and the time has passed, Next returns today, and the branch below
                // adds 7 days.
                DateTime nextRun = new DateTime(fromWhen.Year, fromWhen.Month, fromWhen.Day, _hour, _minute, 0).Next(_dayOfWeek);
                if (nextRun >= fromWhen)
                {
                    return TimeSpan.FromTicks(nextRun.Ticks - fromWhen.Ticks);
                }
                else
                {
                    DateTime nextWeek = nextRun.AddDays(7);
                    return TimeSpan.FromTicks(nextWeek.Ticks - fromWhen.Ticks);
                }
            }
            else
                throw new NotSupportedException("Unsupported start type.");
        }

        public TimeSpan RecurTime()
        {
            if (_start == Start.WhenServiceStarts)
            {
                // A period of -1 ms is the Timer's infinite period, so a start-up trigger fires
                // only once.
                return new TimeSpan(0, 0, 0, 0, Timeout.Infinite);
            }
            else
                return new TimeSpan(0, 0, 0, 0, _recurEveryMilliseconds);
        }


        public System.Threading.Timer GetTimer(TimerCallback timerCallback)
        {
            // Uses local time, so daily and weekly triggers follow the machine's clock as it reads
            // when the timer is created.
            TimeSpan dueTime = this.DueTime(DateTime.Now);
            TimeSpan recurTime = this.RecurTime();
            return new System.Threading.Timer(timerCallback, null, dueTime, recurTime);
        }
    }
}
