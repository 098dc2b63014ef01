/*
 * Date helpers used by Trigger for weekly scheduling and for the end of a month.
 */
using System;

namespace Tasks.Extensions
{
    public static class DateTimes
    {
        public static DateTime Next(this DateTime date, DayOfWeek dayOfWeek)
        {
            // The same weekday returns the date itself; from Wednesday (3) to Monday (1) the step
            // is 7 + 1 - 3 = 5 days.
            int increment = dayOfWeek < date.DayOfWeek ? 7 : 0;
            return date.AddDays(increment + (int)dayOfWeek - (int)date.DayOfWeek);
        }

        /// <summary>
        /// Returns the month's last day at 00:00, whatever the input's time of day.
        /// </summary>
        public static DateTime LastDayOfTheMonthZeroHundred(this DateTime date)
        {
            DateTime startOfNextMonth = new DateTime(date.Year, date.Month, 1);
            startOfNextMonth = startOfNextMonth.AddMonths(1);
            return startOfNextMonth.AddDays(-1);
        }
    }
}
