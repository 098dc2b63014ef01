/*
 * A configuration collection of BackgroundTaskSetting elements keyed by their Type value, together
 * with a loader that copies them from the BackgroundTaskSettingsSection section into a list.
 */
using System.Collections.Generic;
using System.Configuration;

namespace Tasks.Configuration
{
    [ConfigurationCollection(typeof (BackgroundTaskSetting))]
    public class BackgroundTaskSettings : ConfigurationElementCollection
    {
        protected override ConfigurationElement CreateNewElement()
        {
            return new BackgroundTaskSetting();
        }

        protected override object GetElementKey(ConfigurationElement element)
        {
            return ((BackgroundTaskSetting) element).Type;
        }

        public static List<BackgroundTaskSetting> Load()
        {
            var settings = new List<BackgroundTaskSetting>();

            // If the section is missing or of another type, section is null, and the loop below
            // throws NullReferenceException.
            var section = ConfigurationManager.GetSection("BackgroundTaskSettingsSection") as BackgroundTaskSettingsSection;
            foreach (var backgroundTaskSetting in section.BackgroundTaskSettings)
            {
                settings.Add((BackgroundTaskSetting) backgroundTaskSetting);
            }
            return settings;
        }
    }
}
