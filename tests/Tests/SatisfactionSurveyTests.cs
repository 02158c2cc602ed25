/*
 * Runs the survey program as a separate Mono process from a temporary copy laid out as installed,
 * with a config file, a translation file and a registry language value for each test. A run is
 * judged by whether the program is still running after a few seconds and by what it logs. The
 * tests cover showing once a day between the start and end dates, each logged reason for not
 * showing, and the dialog's language taken from the registry with English as the fallback. xUnit
 * builds a new instance per test, so each test gets its own folder and registry subkey.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Win32;
using SatisfactionSurvey;
using Xunit;

/// <summary>
/// Tests in the same collection run one after another, never in parallel.
/// </summary>
[Collection("Windows")]
public class SatisfactionSurveyTests
{
    private readonly string m_root = Path.Combine(Path.GetTempPath(), "survey-" + Guid.NewGuid().ToString("N"));
    private readonly string m_subKey = "SOFTWARE\\SatisfactionSurveyTests\\" + Guid.NewGuid().ToString("N");

    /// <summary>
    /// Lays the program out as it is installed: the exe two folders below Config and Data.
    /// </summary>
    public SatisfactionSurveyTests()
    {
        string bin = AppDomain.CurrentDomain.BaseDirectory;
        Directory.CreateDirectory(Path.Combine(m_root, "Apps", "Survey"));
        foreach (string file in Directory.GetFiles(bin, "*.dll").Concat(new[] { Path.Combine(bin, "SatisfactionSurvey.exe") }))
            File.Copy(file, Path.Combine(m_root, "Apps", "Survey", Path.GetFileName(file)));
        Directory.CreateDirectory(Path.Combine(m_root, "Config"));
        Directory.CreateDirectory(Path.Combine(m_root, "Data"));
        // The translation file comes from the source tree, five folders above the build output.
        File.Copy(Path.Combine(bin, "..", "..", "..", "..", "..", "009_SatisfactionSurvey", "src", "Data", "SatisfactionSurveyTranslation.xml"), Path.Combine(m_root, "Data", "SatisfactionSurveyTranslation.xml"));
        // The config names this value as lowercase "langue", and the tests still expect it to be
        // found.
        using (RegistryKey key = Registry.LocalMachine.CreateSubKey(m_subKey)) key.SetValue("LANGUE", "FR");
    }

    private void Config(string show, string lastDate, string start, string end)
    {
        // Overwrites the config on each call; the subkey and value name point the program at the
        // per-test LANGUE value, and FR and EN map to French and English.
        File.WriteAllText(Path.Combine(m_root, "Config", "ConfigSatisfationSurvey.xml"),
            "<SatisfactionSurvey><GeneralData><ShowSurvay value='" + show + "' /><LastDateShowSurvay value='" + lastDate + "' />"
            + "<StartDate value='" + start + "' /><EndDate value='" + end + "' /><LanguageRegistrySubKey value='" + m_subKey + "' />"
            + "<LanguageRegistryKeyName value='langue' /></GeneralData><SupportedLanguages><Language name='FR' mapped='French' />"
            + "<Language name='EN' mapped='English' /></SupportedLanguages></SatisfactionSurvey>");
    }

    private static string Day(int offset)
    {
        // Dates use the dd/MM/yyyy form the config holds; Day(-1) is yesterday and Day(0) is
        // today.
        return DateTime.Today.AddDays(offset).ToString("dd/MM/yyyy");
    }

    /// <summary>
    /// Starts the program from its folder; gives whether it was still running (showing its window)
    /// after a few seconds, and the log.
    /// </summary>
    private bool Run(out string log)
    {
        ProcessStartInfo start = new ProcessStartInfo("mono", "SatisfactionSurvey.exe") { UseShellExecute = false, WorkingDirectory = Path.Combine(m_root, "Apps", "Survey") };
        // Set only in the child process's environment.
        start.EnvironmentVariables["PROCESSOR_ARCHITECTURE"] = "x86";
        Process run = Process.Start(start);
        // Still running after 4 seconds counts as showing the window; an earlier exit means the
        // program chose not to show it.
        bool shown = !run.WaitForExit(4000);
        if (shown) run.Kill();
        // Waiting again after Kill lets the process end before its log is read.
        run.WaitForExit();
        string path = Path.Combine(m_root, "Data", "User", "Logs", "LogSatisfactionSurvey.txt");
        log = File.Exists(path) ? File.ReadAllText(path) : "";
        return shown;
    }

    [Fact]
    public void TheSurveyShowsOnceADayWithinItsWindow()
    {
        Config("true", Day(-1), Day(-1), Day(1));
        string log;

        Assert.True(Run(out log));
        Assert.Contains("Language is French", log);
        // The run is expected to write today into the config's last-shown date.
        Assert.Contains("value=\"" + Day(0) + "\"", File.ReadAllText(Path.Combine(m_root, "Config", "ConfigSatisfationSurvey.xml")));
        Assert.False(Run(out log));
        // A second run on the same day exits at once and logs why.
        Assert.Contains("because it was already started today", log);
    }

    [Theory]
    [InlineData("false", -1, -1, 1, "it is not allowed from the Survey configuration file")]
    [InlineData("true", -1, 1, 2, "the present day is not included in the config date interval")]
    [InlineData("true", -1, -2, -1, "the present day is not included in the config date interval")]
    [InlineData("true", 99, -1, 1, "Exception in application")]
    public void TheSurveyIsNotShownAndTheLogSaysWhy(string show, int lastDay, int startDay, int endDay, string reason)
    {
        // 99 selects a last date that is not in dd/MM/yyyy form, which should be logged as an
        // exception; the other cases turn showing off, put today before the start, or put today
        // after the end.
        Config(show, lastDay == 99 ? "2020-01-01" : Day(lastDay), Day(startDay), Day(endDay));
        string log;

        Assert.False(Run(out log));
        Assert.Contains(reason, log);
    }

    [Fact]
    public void TheDialogTakesTheRegistrysLanguageOrStaysInEnglish()
    {
        Config("true", Day(-1), Day(-1), Day(1));
        string cwd = Environment.CurrentDirectory;
        // The dialog is built in this process, so the working directory moves to the app folder
        // for its relative paths and is restored in finally.
        Environment.CurrentDirectory = Path.Combine(m_root, "Apps", "Survey");
        try
        {
            using (SurveyDialogBox french = new SurveyDialogBox())
            {
                french.Show();
                Assert.Equal("Enquête de satisfaction", french.Text);
                Assert.Contains(french.Controls.Cast<Control>(), c => c.Text == "Fermer");
            }
            // XX is not a supported language, so the dialog is expected in English.
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(m_subKey)) key.SetValue("LANGUE", "XX");
            using (SurveyDialogBox english = new SurveyDialogBox())
            {
                english.Show();
                Assert.Equal("Satisfaction survey", english.Text);
                Assert.Contains(english.Controls.Cast<Control>(), c => c.Text == "Close");
                // The English dialog is also expected to carry an image.
                Assert.Contains(english.Controls.Cast<Control>(), c => c is PictureBox && ((PictureBox)c).Image != null);
            }
        }
        finally
        {
            Environment.CurrentDirectory = cwd;
        }
    }
}
