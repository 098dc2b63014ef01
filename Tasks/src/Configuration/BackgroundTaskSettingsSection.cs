using System.Configuration;

namespace Tasks.Configuration
{
    /// <summary>
    /// Handler for the 'BackgroundTaskSettings' section of an App.config file.
    /// </summary>
    public class BackgroundTaskSettingsSection : ConfigurationSection
    {
        /// <summary>
        /// Default collection, so child elements sit directly inside the section.
        /// </summary>
        [ConfigurationProperty("BackgroundTaskSettings", IsDefaultCollection = true)]
        public BackgroundTaskSettings BackgroundTaskSettings
        {
            get
            {
                // Returns an empty collection when the element is absent.
                return (BackgroundTaskSettings) base["BackgroundTaskSettings"];
            }
        }
    }
}
