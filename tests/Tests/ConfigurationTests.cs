/*
 * Checks values read from the test run's configuration: a named key, null for an absent key, and
 * typed connection-string, flag and mail-server settings.
 */
using LANNEVAN.Configuration;
using RENTADEX.Configuration;
using Xunit;

public class ConfigurationTests
{
    [Fact]
    public void SettingsAreReadFromTheConfiguration()
    {
        Assert.Equal("TestsApp", ConfigSettingsBase.GetConfigKey("ApplicationName"));
        Assert.Null(ConfigSettingsBase.GetConfigKey("Missing"));
        Assert.Equal("Data Source=tests", AppSettingsBase.DBConnectionString);
        Assert.True(AppSettingsBase.EnableGoogleAnalytics);
        Assert.Equal("mail.tests", AppSettingsBase.SMTPServer);
    }
}
