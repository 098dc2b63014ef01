/*
 * Maps one configuration element's attributes to typed read-only properties. Each getter returns
 * the value the configuration system parsed, or the declared default when the attribute is absent.
 * If Type or Assembly is missing, the configuration system rejects the element.
 */
using System.Configuration;

namespace Tasks.Configuration
{
    /// <summary>
    /// One task line of the BackgroundTaskSettingsSection: the task's type and assembly, its log
    /// file and its schedule.
    /// </summary>
    public class BackgroundTaskSetting : ConfigurationElement
    {
        /// <summary>
        /// Being the key, Type identifies this element within its collection.
        /// </summary>
        [ConfigurationProperty("Type", IsKey = true, IsRequired = true)]
        public string Type { get { return (string)this["Type"]; } }

        [ConfigurationProperty("Assembly", IsRequired = true)]
        public string Assembly { get { return (string)this["Assembly"]; } }

        [ConfigurationProperty("LogFilePath")]
        public string LogFilePath { get { return (string)this["LogFilePath"]; } }

        /// <summary>
        /// Each schedule flag is read independently and defaults to false. The hour and minute
        /// settings next to each flag default to 0, which is midnight.
        /// </summary>
        [ConfigurationProperty("WhenServiceStarts", DefaultValue = false)]
        public bool WhenServiceStarts { get { return (bool)this["WhenServiceStarts"]; } }

        [ConfigurationProperty("Daily", DefaultValue = false)]
        public bool Daily { get { return (bool)this["Daily"]; } }

        [ConfigurationProperty("DailyHour", DefaultValue = 0)]
        public int DailyHour { get { return (int)this["DailyHour"]; } }

        [ConfigurationProperty("DailyMinute", DefaultValue = 0)]
        public int DailyMinute { get { return (int)this["DailyMinute"]; } }

        [ConfigurationProperty("Weekly", DefaultValue = false)]
        public bool Weekly { get { return (bool)this["Weekly"]; } }

        [ConfigurationProperty("WeeklyDayOfWeek", DefaultValue = 0)]
        public int WeeklyDayOfWeek { get { return (int)this["WeeklyDayOfWeek"]; } }

        [ConfigurationProperty("WeeklyHour", DefaultValue = 0)]
        public int WeeklyHour { get { return (int)this["WeeklyHour"]; } }

        [ConfigurationProperty("WeeklyMinute", DefaultValue = 0)]
        public int WeeklyMinute { get { return (int)this["WeeklyMinute"]; } }

        [ConfigurationProperty("Loop", DefaultValue = false)]
        public bool Loop { get { return (bool)this["Loop"]; } }

        /// <summary>
        /// The value is a count of seconds, so 300 stands for five minutes.
        /// </summary>
        [ConfigurationProperty("LoopTimeSpanSeconds", DefaultValue = 0)]
        public int LoopTimeSpanSeconds { get { return (int)this["LoopTimeSpanSeconds"]; } }
    }
}
