using System.Configuration;

namespace LANNEVAN.Configuration
{
    /// <summary>
    /// Wraps the System.Configuration.ConfigurationSection
    /// to give descendants default implementations of IConfigSettings
    /// for customary names mapped to AppSettings in .config
    /// </summary>
    public class ConfigSettingsBase : ConfigurationSection, IConfigSettings
    {
        /// <summary>
        /// Returns null when appSettings has no such key, so callers must handle a missing value.
        /// </summary>
        public static string GetConfigKey(string keyName) => ConfigurationManager.AppSettings[keyName];
    }
}
