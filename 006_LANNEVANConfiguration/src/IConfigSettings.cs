namespace LANNEVAN.Configuration
{
    /// <summary>
    /// Marks a configuration settings class; ConfigSettingsBase gives its customary defaults.
    /// </summary>
    public interface IConfigSettings
    {
    }
}
