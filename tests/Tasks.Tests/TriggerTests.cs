/*
 * Checks each Trigger kind's DueTime (the delay from a given moment to the first run) and
 * RecurTime (the period after that) against a fixed Wednesday at 10:30, and the Next extension.
 */
using System;
using Tasks.Base;
using Tasks.Extensions;
using Xunit;

namespace Tasks.Tests
{
    public class TriggerTests
    {
        // A Wednesday.
        private static readonly DateTime Now = new DateTime(2026, 12, 16, 10, 30, 0);

        [Fact]
        public void WhenServiceStartsRunsAtOnceAndOnce()
        {
            var trigger = Trigger.WhenServiceStarts();
            Assert.Equal(TimeSpan.Zero, trigger.DueTime(Now));
            // -1 ms is the infinite timeout value, so a start trigger never recurs.
            Assert.Equal(TimeSpan.FromMilliseconds(-1), trigger.RecurTime());
        }

        [Fact]
        public void DailyRunsLaterTodayOrTomorrowThenEveryDay()
        {
            Assert.Equal(TimeSpan.FromMinutes(30), Trigger.Daily(11, 0).DueTime(Now));
            // A time equal to now is due at once, not a day later.
            Assert.Equal(TimeSpan.Zero, Trigger.Daily(10, 30).DueTime(Now));
            // 9:30 has passed, so the next run is tomorrow: 23 hours from 10:30.
            Assert.Equal(TimeSpan.FromHours(23), Trigger.Daily(9, 30).DueTime(Now));
            Assert.Equal(TimeSpan.FromDays(1), Trigger.Daily(9, 30).RecurTime());
        }

        [Fact]
        public void WeeklyRunsOnTheComingDayOrAWeekLater()
        {
            // Friday is two days after Wednesday at the same 10:30.
            Assert.Equal(TimeSpan.FromDays(2), Trigger.Weekly(DayOfWeek.Friday, 10, 30).DueTime(Now));
            Assert.Equal(TimeSpan.FromHours(1), Trigger.Weekly(DayOfWeek.Wednesday, 11, 30).DueTime(Now));
            // Wednesday 9:30 has passed, so the run is a week ahead minus the hour already gone: 7
            // days less 1 hour.
            Assert.Equal(TimeSpan.FromDays(7) - TimeSpan.FromHours(1), Trigger.Weekly(DayOfWeek.Wednesday, 9, 30).DueTime(Now));
            Assert.Equal(TimeSpan.FromDays(7), Trigger.Weekly(DayOfWeek.Monday, 0, 0).RecurTime());
        }

        [Fact]
        public void LoopFirstRunsWithinItsPeriodThenEveryPeriod()
        {
            var trigger = Trigger.Loop(TimeSpan.FromMinutes(10));
            var due = trigger.DueTime(Now);
            // The first run falls between half a period and a full period, here 5 to 10 minutes.
            Assert.InRange(due, TimeSpan.FromMinutes(5), TimeSpan.FromMinutes(10));
            Assert.Equal(TimeSpan.FromMinutes(10), trigger.RecurTime());
        }

        [Fact]
        public void NextWrapsIntoNextWeekAndKeepsTheTimeOfDay()
        {
            // Monday lies before Wednesday in the week, so it wraps to the Monday five days ahead,
            // keeping 10:30.
            Assert.Equal(new DateTime(2026, 12, 21, 10, 30, 0), Now.Next(DayOfWeek.Monday));
        }
    }
}
