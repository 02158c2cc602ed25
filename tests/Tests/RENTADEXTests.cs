/*
 * Exercises the utility and logging helpers: registry reads and writes under several root
 * spellings, text-to-property conversion, hashing, byte-to-string decoding, and two event loggers
 * whose entries are read back from the folder Mono's local event log writes to. The extern alias
 * keeps apart two assemblies that both define RENTADEX.Logging.EventLogger; the plain name reaches
 * one and FullEventLogger the other. FullEventLogger's LogName, ApplicationName and LogFileName
 * are static, so values set by one test stay set for the next.
 */
extern alias RENTADEXLogging;
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using RENTADEX.Utility;
using Xunit;
using FullEventLogger = RENTADEXLogging::RENTADEX.Logging.EventLogger;

public class RENTADEXTests
{
    public class Target
    {
        public Color Colour { get; set; }
        public DayOfWeek Day { get; set; }
        public bool Flag { get; set; }
        public string Text { get; set; }
    }

    [Fact]
    public void RegistryHelperSetsAndGetsAValue()
    {
        // A fresh Guid subkey per run keeps values from earlier runs out of the reads; every
        // current-user root spelling used here, "currentuser" included, is expected to reach the
        // same key.
        string key = "currentuser\\Software\\RENTADEXTests\\" + Guid.NewGuid().ToString("N") + "\\Port";

        RegistryHelper.SetValue(key.Replace("currentuser", "HKCU"), "COM3");

        Assert.Equal("COM3", RegistryHelper.GetValue(key));
        Assert.Equal("COM3", RegistryHelper.GetValue(key.Replace("currentuser", "HKLU")));
        Assert.Equal("COM3", RegistryHelper.GetValue(key.Replace("currentuser", "HKEY_CURRENT_USER")));
    }

    [Fact]
    public void RegistryHelperGivesNullForAShortPathOrAnUnknownRoot()
    {
        // This subkey is fixed rather than per run, so the value is in place for the lookups below
        // whatever ran before.
        RegistryHelper.SetValue("hklu\\Software\\RENTADEXTests\\Kept\\Port", "COM4");

        // A path holding only a root and a value name, with no subkey between, is expected to give
        // null.
        Assert.Null(RegistryHelper.GetValue("hklu\\Port"));
        // The same full path that holds COM4 under hklu gives null once the root word is unknown.
        Assert.Null(RegistryHelper.GetValue("hkxx\\Software\\RENTADEXTests\\Kept\\Port"));
        Assert.Null(RegistryHelper.GetValue("no-backslash"));
    }

    [Fact]
    public void ReflectionHelperConvertsTextToThePropertyType()
    {
        Target target = new Target();

        // Six hex digits carry no alpha, and the colour is expected fully opaque: FF8000 gives
        // alpha 255, red 255, green 128, blue 0.
        ReflectionHelper.SetPropertyFromStringValue(target, "Colour", "#FF8000");
        ReflectionHelper.SetPropertyFromStringValue(target, "Day", "Friday");
        ReflectionHelper.SetPropertyFromStringValue(target, "Flag", "TRUE");
        // SetPropertyFromValue assigns the value with no text conversion.
        ReflectionHelper.SetPropertyFromValue(target, "Text", "as is");

        // Compared through ToArgb because Color equality also weighs the colour's name and
        // known-colour state, not just its channels.
        Assert.Equal(Color.FromArgb(255, 255, 128, 0).ToArgb(), target.Colour.ToArgb());
        Assert.Equal(DayOfWeek.Friday, target.Day);
        Assert.True(target.Flag);
        Assert.Equal("as is", target.Text);
    }

    [Fact]
    public void TypeConverterGivesNullWhenTextDoesNotParse()
    {
        Assert.Equal(Color.Red.ToArgb(), ((Color)TypeConverter.ParseAndConvert("Red", typeof(Color))).ToArgb());
        // An unknown colour name gives an empty Color with ARGB 0 rather than null, unlike the
        // failing cases below.
        Assert.Equal(0, ((Color)TypeConverter.ParseAndConvert("NoSuchColour", typeof(Color))).ToArgb());
        // Eight hex digits, with an alpha byte first, are expected to fail, though six digits
        // parse.
        Assert.Null(TypeConverter.ParseAndConvert("#80FF8000", typeof(Color)));
        Assert.Null(TypeConverter.ParseAndConvert("friday", typeof(DayOfWeek)));
        Assert.Null(TypeConverter.ParseAndConvert("yes", typeof(bool)));
        Assert.Null(TypeConverter.ParseAndConvert("12x", typeof(int)));
        // For a nullable int the text itself, not a converted number, is expected back.
        Assert.Equal("7", TypeConverter.ParseAndConvert("7", typeof(int?)));
    }

    [Fact]
    public void HashAndStringHelpers()
    {
        Assert.Equal("CE-14-73-CF-80-C6-B3-FD-A8-E3-DF-C0-06-AD-C3-15", EncryptionHelper.GetHashValue("abc"));
        Assert.Equal("AB", StringHelper.GetString(new byte[] { 4, 0x41, 0x00, 0x42 }));
    }

    private static string[] EventLogEntries(string logName)
    {
        // MONO_EVENTLOG_TYPE holds "local:" followed by a folder; each log name gets its own
        // subfolder of .log files, read here one entry per file. If the variable is unset this
        // line throws.
        string folder = Path.Combine(Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring("local:".Length), logName);
        // A log never written to has no folder and gives an empty array.
        return Directory.Exists(folder) ? Directory.GetFiles(folder, "*.log").Select(File.ReadAllText).ToArray() : new string[0];
    }

    [Fact]
    public void EventLoggersWriteToTheEventLog()
    {
        // A random eight-character log name keeps entries from other runs and tests out of the
        // results.
        string logName = "Log" + Guid.NewGuid().ToString("N").Substring(0, 8);

        RENTADEX.Logging.EventLogger.WriteEvent_Warning(logName, "Tests011", "from 011");
        FullEventLogger.WriteEventId(logName, "Tests010Id", "from 010", EventLogEntryType.Information, 42);

        string[] entries = EventLogEntries(logName);
        // EntryType 2 is the numeric value of EventLogEntryType.Warning.
        Assert.Contains(entries, e => e.Contains("from 011") && e.Contains("Source: Tests011") && e.Contains("EntryType: 2"));
        // The last argument, 42, is expected as the entry's instance ID.
        Assert.Contains(entries, e => e.Contains("from 010") && e.Contains("InstanceID: 42"));
    }

    [Fact]
    public void TheFullerLoggerWritesEachInnerExceptionAsAnEntry()
    {
        FullEventLogger.LogName = "Log" + Guid.NewGuid().ToString("N").Substring(0, 8);
        FullEventLogger.ApplicationName = "Tests010";

        FullEventLogger.WriteEvent_Error("failed", new InvalidOperationException("outer", new ArgumentException("middle", new IOException("inner"))));

        string[] entries = EventLogEntries(FullEventLogger.LogName);
        // One entry per exception in the three-level chain: outer, middle and inner.
        Assert.Equal(3, entries.Length);
        Assert.Contains(entries, e => e.Contains("failed") && e.Contains("Exception Message: outer"));
        Assert.Contains(entries, e => e.Contains("Inner Exception") && e.Contains("Exception Message: middle"));
        Assert.Contains(entries, e => e.Contains("Exception Message: inner"));
    }

    [Fact]
    public void AnEventLogThatCannotBeWrittenFallsBackToTheLogFile()
    {
        string file = Path.Combine(Path.GetTempPath(), "fallback-" + Guid.NewGuid() + ".log");
        FullEventLogger.LogFileName = file;

        // The NUL character makes the log name unusable, so the event log write fails and the
        // entry is expected in LogFileName instead.
        FullEventLogger.WriteEvent_Error("bad\0log", "TestsFallBack", "lost");

        Assert.True(File.Exists(file));
        Assert.NotEmpty(File.ReadAllText(file));
    }
}
