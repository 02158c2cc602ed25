/*
 * Tests a class that stores probe names, IDs and PINs in an XML file, and an AES helper that turns
 * text into Base64 and back. Each probe test uses a fresh temp path. A second instance opening the
 * same path sees what the setters wrote, so setters save to the file.
 */
using System;
using System.IO;
using Xunit;

public class DeviceInformationsTests
{
    private static string TempFile()
    {
        return Path.Combine(Path.GetTempPath(), "probes-" + Guid.NewGuid() + ".xml");
    }

    [Fact]
    public void ProbeFileKeepsIdsAndPinsByName()
    {
        string path = TempFile();
        CDeviceInformationsFile_DotNet probes = new CDeviceInformationsFile_DotNet();

        // Opening a path that does not exist still returns true.
        Assert.True(probes.open(path));
        Assert.True(probes.setIDForName("ID1", "PROBE1"));
        Assert.True(probes.setPinForName("1234", "PROBE1"));
        Assert.True(probes.setIDForName("ID2", "PROBE2"));

        // A separate instance, so the reads below come from the file on disk.
        CDeviceInformationsFile_DotNet reopened = new CDeviceInformationsFile_DotNet();
        Assert.True(reopened.open(path));
        string[] ids = new string[0];
        // Fills the array through ref, in the order the probes were added.
        Assert.True(reopened.getKnownIDs(ref ids));
        Assert.Equal(new[] { "ID1", "ID2" }, ids);
        Assert.Equal("1234", reopened.getPinForName("PROBE1"));
        Assert.Equal("1234", reopened.getPinForID("ID1"));
        // PROBE2 has no PIN, so null. An unknown ID gives an empty name, not null.
        Assert.Null(reopened.getPinForID("ID2"));
        Assert.Equal("PROBE2", reopened.getProbeNameForID("ID2"));
        Assert.Equal("", reopened.getProbeNameForID("ID9"));
        Assert.True(reopened.isKnownProbeByID("ID1"));
        Assert.False(reopened.isKnownProbeByID("ID9"));
    }

    [Fact]
    public void OpenDropsLowerCaseNamesEmptyEntriesAndDuplicateIds()
    {
        string path = TempFile();
        // A lower-case name, empty ID and PIN, two probes sharing ID T, and one valid probe.
        File.WriteAllText(path, "<ProbeInformations>"
            + "<Probe ProbeName='lower' ProbeID='L1' PIN='1' />"
            + "<Probe ProbeName='EMPTY' ProbeID='' PIN='' />"
            + "<Probe ProbeName='TWIN1' ProbeID='T' PIN='2' />"
            + "<Probe ProbeName='TWIN2' ProbeID='T' PIN='3' />"
            + "<Probe ProbeName='GOOD' ProbeID='G' PIN='4' /></ProbeInformations>");
        CDeviceInformationsFile_DotNet probes = new CDeviceInformationsFile_DotNet();

        Assert.True(probes.open(path));
        // open rewrites the file without the dropped entries.
        Assert.DoesNotContain("lower", File.ReadAllText(path));
        Assert.DoesNotContain("EMPTY", File.ReadAllText(path));
        // Both probes sharing ID T are dropped, not just the second one.
        Assert.False(probes.isKnownProbeByID("T"));
        Assert.Null(probes.getPinForID("L1"));
        Assert.Equal("4", probes.getPinForID("G"));
    }

    [Fact]
    public void AnUnreadableProbeFileIsReplacedByAnEmptyOne()
    {
        string path = TempFile();
        // Truncated XML.
        File.WriteAllText(path, "<ProbeInformations><Probe ProbeID='X'");
        CDeviceInformationsFile_DotNet probes = new CDeviceInformationsFile_DotNet();

        // open still succeeds, with no probes known.
        Assert.True(probes.open(path));
        string[] ids = new string[0];
        Assert.True(probes.getKnownIDs(ref ids));
        Assert.Empty(ids);

        // An entry with no ProbeName is dropped as well.
        File.WriteAllText(path, "<ProbeInformations><Probe ProbeID='X' /></ProbeInformations>");
        Assert.True(probes.open(path));
        Assert.DoesNotContain("X", File.ReadAllText(path));
        // Deleting the file after open and then calling getKnownIDs writes the file again.
        File.Delete(path);
        Assert.True(probes.getKnownIDs(ref ids));
        Assert.True(File.Exists(path));
    }

    [Fact]
    public void AesEncryptsToBase64AndBack()
    {
        // Two 16-character strings.
        DotNetAESCrypt_Impl aes = new DotNetAESCrypt_Impl("0123456789abcdef", "fedcba9876543210");

        string encrypted = aes.encryptUnicodeToBase64("hello world");

        Assert.NotEqual("hello world", encrypted);
        Assert.Equal("hello world", aes.decryptBase64ToUnicode(encrypted));
        // Empty input gives null, not an empty Base64 string.
        Assert.Null(aes.encryptUnicodeToBase64(""));
    }

    [Fact]
    public void AesWithAKeyOfAWrongLengthGivesNull()
    {
        // A five-character first argument gives null in both directions instead of throwing.
        DotNetAESCrypt_Impl aes = new DotNetAESCrypt_Impl("short", "fedcba9876543210");

        Assert.Null(aes.encryptUnicodeToBase64("hello"));
        Assert.Null(aes.decryptBase64ToUnicode("AAAA"));
    }
}
