using System.Configuration;

namespace Tasks.Configuration
{
    /// <summary>
    /// One task line of the BackgroundTaskSettingsSection: the task's type and assembly, its log
    /// file and its schedule.
    /// </summary>
    public class BackgroundTaskSetting : ConfigurationElement
    {
        [ConfigurationProperty("Type", IsKey = true, IsRequired = true)]
        public string Type => (string)this["Type"];

        [ConfigurationProperty("Assembly", IsRequired = true)]
        public string Assembly => (string)this["Assembly"];

        [ConfigurationProperty("LogFilePath")]
        public string LogFilePath => (string)this["LogFilePath"];

        [ConfigurationProperty("WhenServiceStarts", DefaultValue = false)]
        public bool WhenServiceStarts => (bool)this["WhenServiceStarts"];

        [ConfigurationProperty("Daily", DefaultValue = false)]
        public bool Daily => (bool)this["Daily"];

        [ConfigurationProperty("DailyHour", DefaultValue = 0)]
        public int DailyHour => (int)this["DailyHour"];

        [ConfigurationProperty("DailyMinute", DefaultValue = 0)]
        public int DailyMinute => (int)this["DailyMinute"];

        [ConfigurationProperty("Weekly", DefaultValue = false)]
        public bool Weekly => (bool)this["Weekly"];

        [ConfigurationProperty("WeeklyDayOfWeek", DefaultValue = 0)]
        public int WeeklyDayOfWeek => (int)this["WeeklyDayOfWeek"];

        [ConfigurationProperty("WeeklyHour", DefaultValue = 0)]
        public int WeeklyHour => (int)this["WeeklyHour"];

        [ConfigurationProperty("WeeklyMinute", DefaultValue = 0)]
        public int WeeklyMinute => (int)this["WeeklyMinute"];

        [ConfigurationProperty("Loop", DefaultValue = false)]
        public bool Loop => (bool)this["Loop"];

        [ConfigurationProperty("LoopTimeSpanSeconds", DefaultValue = 0)]
        public int LoopTimeSpanSeconds => (int)this["LoopTimeSpanSeconds"];
    }
}
