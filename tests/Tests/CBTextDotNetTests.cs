/*
 * Writes a key=value translation file to a fresh temp folder and checks that getText returns the
 * stored text for a known key, or else the default wrapped in the constructor's prefix and suffix.
 */
using System;
using System.IO;
using Xunit;

public class CBTextDotNetTests
{
    [Fact]
    public void TextsComeFromTheDictionaryOrWrapTheDefault()
    {
        string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        // The third line keeps its later "=" in the value.
        File.WriteAllLines(Path.Combine(folder, "diagOnCan_FR.bqm"), new[] { "59662=Port COM du lecteur", "not an entry", "59663=Laisser vide = désactiver" });

        using (CBTextDotNet texts = new CBTextDotNet("DiagOnCan", folder, "diagOnCan_FR.bqm", "!", "?"))
        {
            Assert.Equal("Port COM du lecteur", texts.getText("59662", "COM port"));
            Assert.Equal("Laisser vide = désactiver", texts.getText("59663", "Leave empty"));
            // Key 59664 is absent, so the default comes back with "!" before it and "?" after it.
            Assert.Equal("!To test?", texts.getText("59664", "To test"));
        }
    }
}
