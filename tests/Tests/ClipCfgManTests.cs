/*
 * Runs ClipCfgMan with mono as a separate process in a temporary tree laid out like an install,
 * then checks its exit code, its log and the encrypted LCF file it writes. The constructor copies
 * the executable, writes a WMI data file holding the serial number, sets the CD version in the
 * registry and writes the app config pointing at a free local port. Only tests that call Server
 * start the configuration server on that port, so uploads fail in every other test. Run points
 * allusersprofile and WMI_DATA at the tree, which puts the LCF and the log under m_profile. The
 * last test calls ClipConfiguration directly instead.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Net.Sockets;
using System.Xml;
using Microsoft.Win32;
using Xunit;

/// <summary>
/// Runs ClipCfgMan as it is installed: the exe three folders below the CLIP folder, the LCF and
/// the log under %allusersprofile%, the version in the registry and the serial number in WMI.
/// </summary>
public class ClipCfgManTests : IDisposable
{
    /// <summary>
    /// xUnit creates a new instance for each test, so every test gets its own tree.
    /// </summary>
    private readonly string m_root = Path.Combine(Path.GetTempPath(), "clipcfg-" + Guid.NewGuid().ToString("N"));
    private readonly string m_bin;
    private readonly string m_profile;
    private readonly string m_params;
    /// <summary>
    /// Stays null unless Server is called. Dispose kills it only in that case.
    /// </summary>
    private Process m_server;
    private int m_port;

    public ClipCfgManTests()
    {
        // The bin folder sits three levels below m_root, next to the CLIP folder created below it.
        m_bin = Path.Combine(m_root, "Apps", "ClipCfgMan", "bin");
        m_profile = Path.Combine(m_root, "ProgramData");
        m_params = Path.Combine(m_root, "Params");
        Directory.CreateDirectory(m_bin);
        Directory.CreateDirectory(m_params);
        // Folder for the RPG_TRACE files that the trace-count test writes.
        Directory.CreateDirectory(Path.Combine(m_root, "CLIP", "data", "user", "Logs"));
        foreach (string file in new[] { "ClipCfgMan.exe", "WmiStandIn.dll" })
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file), Path.Combine(m_bin, file));
        // SN-TEST comes back as Platform/SerialNumber in the LCF and as the server's stored file
        // name SN-TEST.xml.
        File.WriteAllText(Path.Combine(m_root, "wmi.xml"), "<Wmi><Instance Class='Win32_BIOS'><Property Name='SerialNumber'>SN-TEST</Property></Instance></Wmi>");
        using (RegistryKey clip = Registry.LocalMachine.CreateSubKey("SOFTWARE\\OBBEMEX SA\\CLIP\\4.00"))
            clip.SetValue("versionCD", "CD 5.1.2.3 build 17");
        // This only makes sure the key exists. Nothing is written to it.
        using (Registry.CurrentUser.CreateSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Internet Settings")) { }
        // Seven days is the default age limit. The theory rewrites the config with its own limit.
        Configure(FreePort(), 7);
    }

    public void Dispose()
    {
        if (m_server != null) m_server.Kill();
    }

    private static int FreePort()
    {
        // Port 0 lets the OS pick a free port. Stopping the listener releases it for the server.
        TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        return port;
    }

    /// <summary>
    /// The program reads this .config when it starts, so a rewrite before Run takes effect. Each
    /// ParamsFiles entry is "logicalName;pattern", optionally followed by ";C". The trace test
    /// shows that C stores the file gzip-compressed as Base64. local.xml is placed in m_bin, which
    /// is also Run's working directory.
    /// </summary>
    private void Configure(int port, int maxDays)
    {
        // Kept so Server listens on the same port the config names.
        m_port = port;
        File.WriteAllText(Path.Combine(m_bin, "ClipCfgMan.exe.config"),
            "<configuration><configSections><sectionGroup name='applicationSettings' type='System.Configuration.ApplicationSettingsGroup, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089'>"
            + "<section name='ClipCfgMan.Properties.Settings' type='System.Configuration.ClientSettingsSection, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089' /></sectionGroup></configSections>"
            + "<applicationSettings><ClipCfgMan.Properties.Settings>"
            + "<setting name='RemoteServerUrl' serializeAs='String'><value>http://localhost:" + port + "/ClipConfiguration/</value></setting>"
            + "<setting name='maxDaysBetweenSaves' serializeAs='String'><value>" + maxDays + "</value></setting>"
            + "<setting name='ParamsFiles' serializeAs='Xml'><value><ArrayOfString><string>Settings;" + m_params + "/*.xml</string><string>Data;" + m_params + "/*.dat;C</string><string>Local;local.xml</string></ArrayOfString></value></setting>"
            + "</ClipCfgMan.Properties.Settings></applicationSettings></configuration>");
    }

    private string Lcf { get { return Path.Combine(m_profile, "ClipCfgMan", "LCF.xml"); } }

    private string Server()
    {
        string storage = Path.Combine(m_root, "server");
        // The server is given the port and the folder where it stores the uploaded files.
        m_server = Process.Start(new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ClipConfigurationServer.exe") + "\" " + m_port + " \"" + storage + "\"") { UseShellExecute = false, RedirectStandardOutput = true });
        // Blocks until the server writes its first line, so the client is not started before the
        // server has produced output.
        m_server.StandardOutput.ReadLine();
        return storage;
    }

    /// <summary>
    /// Runs the program with its argument; gives its exit code, and the log in log.
    /// </summary>
    private int Run(string argument, out string log)
    {
        // Deleted first, so the log read after the run holds only this run. If the program writes
        // no log, ReadAllText throws.
        string logPath = Path.Combine(m_profile, "ClipCfgMan", "ClipCfgMan.log");
        if (File.Exists(logPath)) File.Delete(logPath);
        // The bare exe name resolves because the working directory is m_bin.
        ProcessStartInfo start = new ProcessStartInfo("mono", "ClipCfgMan.exe " + argument) { UseShellExecute = false, WorkingDirectory = m_bin };
        start.EnvironmentVariables["allusersprofile"] = m_profile;
        start.EnvironmentVariables["WMI_DATA"] = Path.Combine(m_root, "wmi.xml");
        Process run = Process.Start(start);
        // Waits at most 60 seconds. A hung run is killed, then fails the assert.
        bool exited = run.WaitForExit(60000);
        if (!exited) run.Kill();
        Assert.True(exited);
        log = File.ReadAllText(logPath);
        return run.ExitCode;
    }

    private XmlDocument DecryptedLcf(string path)
    {
        XmlDocument doc = new XmlDocument();
        // Decrypt takes the file path and returns the XML text.
        doc.LoadXml(ClipCfgMan.FileCrypt.Decrypt(path));
        return doc;
    }

    /// <summary>
    /// Writes an unencrypted LCF holding only a version and backdates its last write time by
    /// daysOld days. The file holds no date, so the theory's age cases depend on that time.
    /// </summary>
    private void PlainLcf(string version, int daysOld)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(Lcf));
        File.WriteAllText(Lcf, "<ClipConfigurationFile><Clip><Version>" + version + "</Version></Clip></ClipConfigurationFile>");
        File.SetLastWriteTimeUtc(Lcf, DateTime.UtcNow.AddDays(-daysOld));
    }

    [Fact]
    public void AFirstRunUploadsAndTheNextHasNothingToDo()
    {
        string storage = Server();
        string log;

        // With no LCF yet, the first run uploads. The second finds the LCF's version equal to the
        // CC version and stops.
        Assert.Equal(0, Run("", out log));
        Assert.Contains("Saving LCF - successful send", log);
        Assert.Equal("SN-TEST", DecryptedLcf(Lcf).SelectSingleNode("/ClipConfigurationFile/Platform/SerialNumber").InnerText);
        XmlDocument stored = new XmlDocument();
        stored.Load(Path.Combine(storage, "SN-TEST.xml"));
        Assert.Equal("5.1.2.3", stored.SelectSingleNode("/ClipConfigurationFile/Clip/Version").InnerText);

        Assert.Equal(0, Run("", out log));
        Assert.Contains("Nothing to do, CC (5.1.2.3) is not newer than LCF(5.1.2.3)", log);
    }

    [Fact]
    public void CreateLcfWritesTheLcfWithoutTheServer()
    {
        string log;
        PlainLcf("9.9.9.9", 0);

        Assert.Equal(0, Run("-CreateLCF", out log));

        Assert.Contains("Saving LCF - derived mode", log);
        Assert.Equal("5.1.2.3", DecryptedLcf(Lcf).SelectSingleNode("/ClipConfigurationFile/Clip/Version").InnerText);
        Assert.False(File.Exists(Lcf + ".FAILED.xml"));
    }

    [Fact]
    public void DecryptWritesAReadableCopy()
    {
        string log;
        // Creates an LCF to decrypt. Its exit code is not checked.
        Run("-CreateLCF", out log);

        Assert.Equal(0, Run("-Decrypt", out log));

        XmlDocument copy = new XmlDocument();
        copy.Load(Path.Combine(m_profile, "ClipCfgMan", "LCF-decrypted.xml"));
        Assert.Equal("SN-TEST", copy.SelectSingleNode("/ClipConfigurationFile/Platform/SerialNumber").InnerText);
    }

    /// <summary>
    /// The CC version is always 5.1.2.3. With an equal version, 3 days old under a 7-day limit
    /// keeps the LCF, 8 days refreshes it, and a 0-day limit keeps even a 30-day-old file. An older
    /// version or an unparsable one refreshes it, and a newer one does not.
    /// </summary>
    [Theory]
    [InlineData("5.1.2.3", 0, 0, false)]
    [InlineData("5.1.2.3", 3, 7, false)]
    [InlineData("5.1.2.3", 8, 7, true)]
    [InlineData("5.1.2.3", 30, 0, false)]
    [InlineData("5.1.1.9", 0, 7, true)]
    [InlineData("6.0.0.0", 30, 0, false)]
    [InlineData("not a version", 0, 7, true)]
    public void TheLcfIsRefreshedWhenOldOrOfAnOlderVersion(string lcfVersion, int daysOld, int maxDays, bool refreshed)
    {
        // No server is started, so any upload fails. Only the branch logged is checked.
        Configure(m_port, maxDays);
        PlainLcf(lcfVersion, daysOld);
        string log;

        Run("", out log);

        Assert.Equal(refreshed, log.Contains("Collecting CC"));
        Assert.Equal(!refreshed, log.Contains("Nothing to do"));
    }

    [Fact]
    public void AFailedUploadLeavesTheOldLcfAndAFailedCopy()
    {
        // An older version with no server, so the refresh runs and the upload fails.
        PlainLcf("5.1.1.0", 1);
        string before = File.ReadAllText(Lcf);
        string log;

        Run("", out log);

        Assert.Contains("WARNING: configuration not committed.", log);
        // The old LCF stays unchanged. The new configuration goes encrypted into LCF plus
        // ".FAILED.xml".
        Assert.Equal(before, File.ReadAllText(Lcf));
        Assert.Equal("SN-TEST", DecryptedLcf(Lcf + ".FAILED.xml").SelectSingleNode("/ClipConfigurationFile/Platform/SerialNumber").InnerText);
    }

    [Fact]
    public void AnUnreadableLcfIsDroppedAndTheConfigurationSent()
    {
        // Text that is not XML, so loading the LCF fails.
        Directory.CreateDirectory(Path.GetDirectoryName(Lcf));
        File.WriteAllText(Lcf, "not xml");
        string storage = Server();
        string log;

        Run("", out log);

        Assert.Contains("failed to load the existing LCF file", log);
        Assert.True(File.Exists(Path.Combine(storage, "SN-TEST.xml")));
        // After the successful send, the unreadable file is replaced by an encrypted LCF.
        Assert.Equal("5.1.2.3", DecryptedLcf(Lcf).SelectSingleNode("/ClipConfigurationFile/Clip/Version").InnerText);
    }

    /// <summary>
    /// Seven files cover the trace numbers 001 to 005 and make a Total of 5, with each group below
    /// counted once. For 003, a plain file and an AAA_ file whose set has no TYPE count once as
    /// Unsent_AAA__Missing. For 004, two different prefixes count as Ambiguous.
    /// </summary>
    [Fact]
    public void TraceFilesAreCountedByGroupAndParamsFilesEmbedded()
    {
        string logs = Path.Combine(m_root, "CLIP", "data", "user", "Logs");
        string trace = "<set><namedvalue name='TYPE'><value>DIAG</value></namedvalue></set>";
        File.WriteAllText(Path.Combine(logs, "RPG_TRACE_001"), trace);
        File.WriteAllText(Path.Combine(logs, "AAA_RPG_TRACE_002"), trace);
        File.WriteAllText(Path.Combine(logs, "RPG_TRACE_003"), trace);
        File.WriteAllText(Path.Combine(logs, "AAA_RPG_TRACE_003"), "<set />");
        File.WriteAllText(Path.Combine(logs, "AAA_RPG_TRACE_004"), trace);
        File.WriteAllText(Path.Combine(logs, "BBB_RPG_TRACE_004"), trace);
        File.WriteAllText(Path.Combine(logs, "RPG_TRACE_005"), "not xml");
        File.WriteAllText(Path.Combine(m_params, "settings.xml"), "<?xml version='1.0'?><settings><port>COM3</port></settings>");
        File.WriteAllText(Path.Combine(m_params, "data.dat"), "compressed content");
        File.WriteAllText(Path.Combine(m_bin, "local.xml"), "<local />");
        // The script's body writes 300000 zero bytes to standard output, and chmod makes it
        // executable. No assert checks what it produces.
        string batch = Path.Combine(m_root, "CLIP_X91", "Lib", "Tools", "LogsZipper", "listApps.bat");
        Directory.CreateDirectory(Path.GetDirectoryName(batch));
        File.WriteAllText(batch, "#!/bin/sh\nhead -c 300000 /dev/zero\n");
        Process.Start("chmod", "+x \"" + batch + "\"").WaitForExit();
        string log;

        Run("-CreateLCF", out log);

        XmlDocument lcf = DecryptedLcf(Lcf);
        XmlNode counts = lcf.SelectSingleNode("/ClipConfigurationFile/Clip/RpgTraceFiles");
        Assert.Equal("5", counts.Attributes["Total"].Value);
        Assert.Equal("1", counts.Attributes["Orphan_Unknown__DIAG"].Value);
        Assert.Equal("1", counts.Attributes["Sent_AAA__DIAG"].Value);
        Assert.Equal("1", counts.Attributes["Unsent_AAA__Missing"].Value);
        Assert.Equal("1", counts.Attributes["Ambiguous_Ambiguous__Ambiguous"].Value);
        Assert.Equal("1", counts.Attributes["Orphan_Unknown__InvalidXML"].Value);
        // The Settings file is embedded as XML under its ParamsFile element.
        Assert.Equal("COM3", lcf.SelectSingleNode("//ParamsFile[@logicalName='Settings']/settings/port").InnerText);
        Assert.NotNull(lcf.SelectSingleNode("//ParamsFile[@logicalName='Local']/local"));
        XmlNode compressed = lcf.SelectSingleNode("//ParamsFile[@logicalName='Data' and @mode='C']");
        // Mode C content is undone by Base64 decoding and then gzip decompression.
        using (StreamReader reader = new StreamReader(new GZipStream(new MemoryStream(Convert.FromBase64String(compressed.InnerText)), CompressionMode.Decompress)))
            Assert.Equal("compressed content", reader.ReadToEnd());
    }

    [Fact]
    public void TheLcfXmlReadsBackTheInstallDetailsAndSumsCountsOfOneRecordType()
    {
        // Runs in process. Keys "Sent#1196" and "Sent#1197" sum under "Sent" to 3 + 4 = 7, "NULL"
        // keeps its 1, and Total is 7 + 1 = 8.
        ClipCfgMan.ClipConfiguration cc = new ClipCfgMan.ClipConfiguration { ClipVersion = "5.1.2.3", ClipInstallMethod = "Automatic", ClipInstallCountry = "FR" };
        cc.diagSheetRecordsCounts.Add("Sent#1196", "3");
        cc.diagSheetRecordsCounts.Add("Sent#1197", "4");
        cc.diagSheetRecordsCounts.Add("NULL", "1");
        XmlDocument xml = cc.ToXml();
        ClipCfgMan.ClipConfiguration read = new ClipCfgMan.ClipConfiguration();

        // FromXML reports success and reads the install method and country back.
        Assert.True(read.FromXML(xml.OuterXml));

        Assert.Equal("Automatic", read.ClipInstallMethod);
        Assert.Equal("FR", read.ClipInstallCountry);
        XmlNode sheets = xml.SelectSingleNode("/ClipConfigurationFile/Clip/DiagSheets");
        Assert.Equal("7", sheets.Attributes["Sent"].Value);
        Assert.Equal("1", sheets.Attributes["NULL"].Value);
        Assert.Equal("8", sheets.Attributes["Total"].Value);
    }
}
