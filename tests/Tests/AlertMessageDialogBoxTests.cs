/*
 * Checks the alert dialog's texts and layout for each alert type. Build fills the dialog's public
 * fields, calls build and then show, and stores in a shared static how many pixels the form
 * shrank. The tests compare that figure with the warning panel's height. Every dialog a test shows
 * is hidden again before the test ends. The unknown-language test instead checks that build
 * returns false, that a box captioned "Critical Warning" comes up, and that the log file receives
 * two messages.
 */
using System;
using System.IO;
using System.Windows.Forms;
using StatusNotification;
using Xunit;

/// <summary>
/// xUnit runs test classes that share a collection one after another, so no other test in this
/// collection can overwrite s_heightChange or the dialog's static displayDialogBox while these
/// tests run.
/// </summary>
[Collection("Windows")]
public class AlertMessageDialogBoxTests
{
    /// <summary>
    /// Height before build minus height after. Each Build overwrites it, so a test must read it
    /// right after the Build whose change it checks. In the A1 test the reference is built first,
    /// so the value belongs to the A1 dialog.
    /// </summary>
    private static int s_heightChange;

    private static AlertMessageDialogBox Build(string type, string language, DateTime? guarantee, DateTime? obsolescence, DateTime? endOfRental)
    {
        AlertMessageDialogBox dialog = new AlertMessageDialogBox
        {
            m_strAlertType = type, m_strPCSerNum = "SN1", m_strPCModRef = "REF", m_strPCMod = "PC", m_strLanguage = language,
            m_dtGuaranteeDate = guarantee, m_dtObsolescenceDate = obsolescence, m_dtEndOfRentalDate = endOfRental
        };
        // Read before build, because build shrinks the form when it leaves out the warning panel.
        int height = dialog.Height;
        // build returns false when it fails, as with an unknown language, so a failure stops the
        // test here instead of surfacing later as wrong texts.
        Assert.True(dialog.build());
        s_heightChange = height - dialog.Height;
        // In WinForms a child control reports Visible as false while its form is hidden, so the
        // dialog must be shown before any test can see panWarn as visible.
        dialog.showAlertMessageDialogBox();
        return dialog;
    }

    private static Control Find(Form dialog, string name)
    {
        // The search also looks inside nested containers. Indexing [0] throws when no control has
        // the name, so a renamed control fails the test.
        return dialog.Controls.Find(name, true)[0];
    }

    [Fact]
    public void A1ShowsTheDatesWithoutWarningAndMovesTheRestUp()
    {
        // A3 keeps the warning panel, so its OK button position is the baseline for A1, which
        // drops the panel.
        AlertMessageDialogBox reference = Build("A3", "English", null, null, null);
        AlertMessageDialogBox dialog = Build("A1", "English", new DateTime(2025, 2, 1), null, null);
        // For A1 the form shrinks by exactly the hidden panel's height. In the A2 test it shrinks
        // by two pixels more.
        Assert.Equal(Find(dialog, "panWarn").Height, s_heightChange);

        Assert.Equal("Status of your diagnostic PC", Find(dialog, "lblTitle1").Text);
        Assert.Equal("SN1", Find(dialog, "lblSerialNumber").Text);
        Assert.Equal("End of guarantee:", Find(dialog, "lblTitle2").Text);
        // Dates print as two-digit day, two-digit month and four-digit year, with slashes between
        // them.
        Assert.Equal("01/02/2025", Find(dialog, "lblDate").Text);
        // A missing obsolescence date reads "Not known" in English and "Inconnue" in French.
        Assert.Equal("Not known", Find(dialog, "lblDate1").Text);
        Assert.Equal("OK", Find(dialog, "btnOk").Text);
        Assert.False(Find(dialog, "panWarn").Visible);
        // The OK button moves up by the same number of pixels the form lost.
        Assert.Equal(Find(reference, "btnOk").Top - s_heightChange, Find(dialog, "btnOk").Top);
        dialog.hideAlertMessageDialogBox();
        reference.hideAlertMessageDialogBox();
        // Reads false once both shown dialogs have been hidden again.
        Assert.False(AlertMessageDialogBox.displayDialogBox);
    }

    [Fact]
    public void A3AndA5WarnOfTheGuaranteeAndTheObsolescence()
    {
        AlertMessageDialogBox a3 = Build("A3", "English", new DateTime(2025, 2, 1), new DateTime(2026, 3, 4), null);
        AlertMessageDialogBox a5 = Build("A5", "French", null, null, null);

        Assert.Equal("The guarantee of this PC has ended.", Find(a3, "lblWarn").Text);
        Assert.Equal("04/03/2026", Find(a3, "lblDate1").Text);
        Assert.True(Find(a3, "panWarn").Visible);
        Assert.Equal("Ce PC n'est plus supporté.", Find(a5, "lblWarn").Text);
        // With no guarantee date, A5 leaves lblDate empty, while lblDate1 still shows the French
        // "unknown" text.
        Assert.Equal("", Find(a5, "lblDate").Text);
        Assert.Equal("Inconnue", Find(a5, "lblDate1").Text);
        a3.hideAlertMessageDialogBox();
        a5.hideAlertMessageDialogBox();
    }

    [Fact]
    public void A2AndA4TellTheEndOfRental()
    {
        AlertMessageDialogBox a4 = Build("A4", "English", null, null, new DateTime(2026, 12, 31));
        AlertMessageDialogBox a2 = Build("A2", "English", null, null, null);
        // A4 is built first, so this is A2's shrink: the panel height plus 2.
        Assert.Equal(Find(a2, "panWarn").Height + 2, s_heightChange);

        Assert.Equal("End of rental:", Find(a4, "lblTitle2").Text);
        Assert.Equal("31/12/2026", Find(a4, "lblDate").Text);
        Assert.Equal("The rental of this PC has ended.", Find(a4, "lblWarn").Text);
        // A4 hides the third title label.
        Assert.False(Find(a4, "lblTitle3").Visible);
        Assert.Equal("Not known", Find(a2, "lblDate").Text);
        Assert.False(Find(a2, "panWarn").Visible);
        a4.hideAlertMessageDialogBox();
        a2.hideAlertMessageDialogBox();
    }

    [Fact]
    public void A6WarnsOfTheGuaranteeWithItsDate()
    {
        AlertMessageDialogBox a6 = Build("A6", "English", new DateTime(2025, 2, 1), null, null);

        Assert.Equal("End of guarantee:", Find(a6, "lblTitle2").Text);
        Assert.Equal("01/02/2025", Find(a6, "lblDate").Text);
        Assert.Equal("The guarantee of this PC has ended.", Find(a6, "lblWarn").Text);
        // A6 hides the second date label.
        Assert.False(Find(a6, "lblDate1").Visible);
        a6.hideAlertMessageDialogBox();
    }

    [Fact]
    public void AnUnknownLanguageIsLoggedAndShowsTheErrorBoxInstead()
    {
        // Only the type and the language are set, because build fails before the dialog would be
        // shown.
        AlertMessageDialogBox dialog = new AlertMessageDialogBox { m_strAlertType = "A1", m_strLanguage = "Klingon" };
        bool shown = false;
        // This is the WinForms timer. It ticks through the message loop, which the error box's
        // modal loop keeps pumping while build blocks, so the tick can close the box and let build
        // return.
        Timer close = new Timer { Interval = 200 };
        // Matches the error box by its caption and notes that it appeared.
        close.Tick += (sender, e) => { foreach (Form form in Application.OpenForms) if (form.Text == "Critical Warning") { shown = true; form.Close(); break; } };
        close.Start();

        Assert.False(dialog.build());

        // Stopped so it cannot tick during later tests.
        close.Stop();
        Assert.True(shown);
        // The log path is resolved against the current directory, two levels up.
        string log = File.ReadAllText(Path.GetFullPath("../../Data/User/Logs/LogStatusNotification.txt"));
        Assert.Contains("The language 'Klingon' is not in the translation file", log);
        Assert.Contains("Error in building the dialog box", log);
    }
}
