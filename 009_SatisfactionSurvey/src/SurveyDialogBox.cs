/*
 * Builds a fixed-size dialog entirely in code. The constructor places a zoomed picture, a label
 * and a Close button at fixed pixel positions and hooks Load. Load sets the English texts first,
 * then hands each one to the translator as the current value once both a translation file and a
 * language have been found.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;

namespace SatisfactionSurvey
{
    /// <summary>
    /// The survey window: the dongle picture, one message and a button that closes it, with its
    /// texts in the language that the registry names, or in English.
    /// </summary>
    class SurveyDialogBox : Form
    {
        private readonly PictureBox picDongle = new PictureBox();
        private readonly Label lblMessage = new Label();
        private readonly Button btnClose = new Button();

        public SurveyDialogBox()
        {
            picDongle.Image = Properties.Resources.Jalberex_Dongle;
            picDongle.SizeMode = PictureBoxSizeMode.Zoom;
            picDongle.SetBounds(12, 12, 96, 96);
            lblMessage.SetBounds(120, 12, 300, 96);
            btnClose.SetBounds(330, 120, 90, 26);
            // The button closes the form directly, so there is no result code or confirmation
            // step.
            btnClose.Click += (sender, e) => Close();
            Controls.AddRange(new Control[] { picDongle, lblMessage, btnClose });
            // The size follows from the bounds above: the button ends at 330+90=420 and
            // 120+26=146, which leaves a 12-pixel margin on both sides (432 and 158).
            ClientSize = new Size(432, 158);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            // Texts are assigned in Load rather than in the constructor, so the translation file
            // and registry are read only when the form is about to be shown.
            Load += SurveyDialogBox_Load;
        }

        private void SurveyDialogBox_Load(object sender, EventArgs e)
        {
            Text = "Satisfaction survey";
            lblMessage.Text = "Tell us what you think of your diagnostic tools: the survey is waiting for you.";
            btnClose.Text = "Close";

            TextTranslation translation = new TextTranslation();
            XmlDocument xmlTranslationFile;
            string strLanguage, strText;
            // Without a translation file or a supported language the English texts stay.
            if (translation.getTranslationFile(out xmlTranslationFile) && translation.getTranslationLanguage(out strLanguage))
            {
                // Each call receives the English text just assigned, so the English assignments
                // must come before this block.
                Text = translation.getTranslatedText(xmlTranslationFile, strLanguage, "Title", Text, out strText);
                lblMessage.Text = translation.getTranslatedText(xmlTranslationFile, strLanguage, "Message", lblMessage.Text, out strText);
                btnClose.Text = translation.getTranslatedText(xmlTranslationFile, strLanguage, "Close", btnClose.Text, out strText);
            }
        }
    }
}
