/*
 * Fills a topmost notification form with translated texts and device details, choosing which
 * sections to show from the alert type, and then shows or hides it without destroying it. Callers
 * set the m_ properties, call build, and only on a true result call showAlertMessageDialogBox. A
 * static flag, shared by every instance, records whether a dialog is on screen. The show method
 * reads and sets it under a lock, and hiding clears it. Closing is turned into hiding except at
 * Windows shutdown, so one instance can be shown repeatedly.
 */
using System;
using System.Windows.Forms;

namespace StatusNotification
{
    public partial class AlertMessageDialogBox : Form
    {
        /* Data */
        private const string C1 = "C1";
        /// <summary>
        /// These constants and C1 above are keys passed to TextTranslator.getTranslation; each
        /// value equals its own name.
        /// </summary>
        private const string C2 = "C2";
        private const string C3 = "C3";
        private const string H1 = "H1";
        private const string H2 = "H2";
        private const string H3 = "H3";
        private const string H4 = "H4";
        private const string W1 = "W1";
        private const string W2 = "W2";
        private const string W3 = "W3";

        /// <summary>
        /// Set true by showAlertMessageDialogBox and false by hideAlertMessageDialogBox; being
        /// static, one displayed dialog blocks showing any other instance.
        /// </summary>
        public static bool displayDialogBox = false;
        private static object locker = new object();

        /* Attributes */
        public string m_strAlertType { get; set; }
        public string m_strPCSerNum { get; set; }
        public string m_strPCModRef { get; set; }
        public string m_strPCMod { get; set; }
        public string m_strLanguage { get; set; }
        /// <summary>
        /// A null date makes build display the C3 translation instead of a date, except the
        /// guarantee date for A1, A3 and A5, which String.Format turns into an empty string.
        /// </summary>
        public System.DateTime? m_dtGuaranteeDate { get; set; }
        public System.DateTime? m_dtObsolescenceDate { get; set; }
        public System.DateTime? m_dtEndOfRentalDate { get; set; }


        /// <summary>
        ///  Constructor for the alert message dialog box class.
        /// </summary>
        public AlertMessageDialogBox()
        {
            // Initialise the component of the dialog box
            InitializeComponent();

            // Put the dialog box at the center of the screen
            CenterToScreen();

            ShowInTaskbar = false;
        }

        /// <summary>
        /// Returns false and shows the error box when the language's translations cannot be loaded
        /// or the alert type is empty; the translation load is tested first, so every
        /// getTranslation below uses m_strLanguage. A null alert type passes the check, matches no
        /// branch and returns true with only the common texts set.
        /// </summary>
        public bool build()
        {
            CLIPStatusNotification.LogMessageToFile("[AlertMessageDialogBox::build()] Method started");

            // The texts of the dialog box are applied following the translation
            if (!TextTranslator.Instance.getLanguageTranslations(m_strLanguage) || m_strAlertType == "")
            {
                CLIPStatusNotification.LogMessageToFile("[AlertMessageDialogBox::build()] Error in building the dialog box. Error message box will be displayed.");
                errorMessageBox();
                return false;
            }

            lblTitle1.Text = TextTranslator.Instance.getTranslation(H1);
            lblSerialNumber.Text = this.m_strPCSerNum;
            lblModRef.Text = this.m_strPCModRef;
            lblMod.Text = this.m_strPCMod;
            lblAdvice.Text = TextTranslator.Instance.getTranslation(C2);
            btnOk.Text = TextTranslator.Instance.getTranslation(C1);

            // A1, A3 and A5 show guarantee and obsolescence dates; A2 and A4 show only the
            // end-of-rental date; A6 shows only the guarantee date. Any other type keeps the
            // designer placeholder texts for titles, dates and warning.
            if (m_strAlertType == "A1" ||
                m_strAlertType == "A3" ||
                m_strAlertType == "A5")
            {
                lblTitle2.Text = TextTranslator.Instance.getTranslation(H2);
                lblDate.Text = String.Format("{0:dd/MM/yyyy}", m_dtGuaranteeDate);
                lblTitle3.Text = TextTranslator.Instance.getTranslation(H3);
                if (m_dtObsolescenceDate == null)
                {
                    lblDate1.Text = TextTranslator.Instance.getTranslation(C3);
                }
                else
                {
                    lblDate1.Text = String.Format("{0:dd/MM/yyyy}", m_dtObsolescenceDate);
                }
                if (m_strAlertType == "A1")
                {
                    panWarn.Hide();
                    imgWarn.Hide();
                    lblWarn.Hide();
                    // Collapses the warning area: with panWarn 72 high, the form shrinks by 72 and
                    // the controls below move up, e.g. btnOk from 324 to 252.
                    this.Height = this.Height - panWarn.Height;
                    lblAdvice.Top = lblAdvice.Top - panWarn.Height;
                    btnOk.Top = btnOk.Top - panWarn.Height;
                    panPen.Top = panPen.Top - panWarn.Height;
                }
                else if (m_strAlertType == "A3")
                {
                    lblWarn.Text = TextTranslator.Instance.getTranslation(W1);
                }
                else
                {
                    lblWarn.Text = TextTranslator.Instance.getTranslation(W3);
                }
            }
            else if (m_strAlertType == "A2" ||
                     m_strAlertType == "A4")
            {
                lblTitle2.Text = TextTranslator.Instance.getTranslation(H4);
                lblTitle3.Visible = false;
                lblDate1.Visible = false;
                // Height 1 keeps the A2 shift small: it removes 72 + 1 + 1 = 74, moving btnOk from
                // 324 to 250.
                lblTitle3.Height = 1;
                lblDate1.Height = 1;
                if (m_dtEndOfRentalDate == null)
                {
                    lblDate.Text = TextTranslator.Instance.getTranslation(C3);
                }
                else
                {
                    lblDate.Text = String.Format("{0:dd/MM/yyyy}", m_dtEndOfRentalDate);
                }
                // A4 keeps the warning panel, so its controls are not moved and the collapsed
                // labels leave a gap.
                if (m_strAlertType == "A2")
                {
                    panWarn.Hide();
                    imgWarn.Hide();
                    lblWarn.Hide();
                    this.Height = this.Height - panWarn.Height - lblDate1.Height - lblTitle3.Height;
                    lblAdvice.Top = lblAdvice.Top - panWarn.Height - lblDate1.Height - lblTitle3.Height;
                    btnOk.Top = btnOk.Top - panWarn.Height - lblDate1.Height - lblTitle3.Height;
                    panPen.Top = panPen.Top - panWarn.Height - lblDate1.Height - lblTitle3.Height;
                }
                else
                {
                    lblWarn.Text = TextTranslator.Instance.getTranslation(W2);
                }
            }
            else if (m_strAlertType == "A6")
            {
                // Collapses the second date like A2 and A4, but keeps the warning panel with the
                // same W1 text as A3, so nothing moves.
                lblTitle2.Text = TextTranslator.Instance.getTranslation(H2);
                lblTitle3.Visible = false;
                lblDate1.Visible = false;
                lblTitle3.Height = 1;
                lblDate1.Height = 1;
                if (m_dtGuaranteeDate == null)
                {
                    lblDate.Text = TextTranslator.Instance.getTranslation(C3);
                }
                else
                {
                    lblDate.Text = String.Format("{0:dd/MM/yyyy}", m_dtGuaranteeDate);
                }
                lblWarn.Text = TextTranslator.Instance.getTranslation(W1);
            }

            return true;
        }

        private void btnOk_Click(System.Object sender, System.EventArgs e)
        {
            CLIPStatusNotification.LogMessageToFile("[AlertMessageDialogBox::btnOk_Click()] Method started");

            hideAlertMessageDialogBox();
        }

        public void showAlertMessageDialogBox()
        {
            CLIPStatusNotification.LogMessageToFile("[AlertMessageDialogBox::showAlertMessageDialogBox()] Method started");

            // The lock makes the check and the setting of the flag one step, so two threads cannot
            // both show a dialog.
            lock (locker)
            {
                if (!displayDialogBox)
                {
                    // Show must run on the thread that owns the form, so calls from other threads
                    // are marshalled with Invoke.
                    if (InvokeRequired)
                    {
                        Invoke(new MethodInvoker(Show));
                    }
                    else
                    {
                        Show();
                    }

                    displayDialogBox = true;
                }
            }
        }

        private void AlertMessageDialogBox_FormClosing(object sender, FormClosingEventArgs e)
        {
            CLIPStatusNotification.LogMessageToFile("[AlertMessageDialogBox::AlertMessageDialogBox_FormClosing()] Method started");

            // Every close except Windows shutdown is cancelled, and the form is hidden and the
            // flag cleared in both cases, so the instance stays usable for a later show.
            if (e.CloseReason == CloseReason.WindowsShutDown)
            {
                e.Cancel = false;
            }
            else
            {
                e.Cancel = true;
            }

            hideAlertMessageDialogBox();
        }

        public void hideAlertMessageDialogBox()
        {
            CLIPStatusNotification.LogMessageToFile("[AlertMessageDialogBox::hideAlertMessageDialogBox()] Method started");

            // Shared by the OK button and the closing handler; clearing the flag lets the next
            // showAlertMessageDialogBox display a dialog again.
            displayDialogBox = false;
            Hide();
        }

        /// <summary>
        /// Static so build can report failure without a usable dialog; the message is fixed English
        /// text because the translations could not be loaded.
        /// </summary>
        public static void errorMessageBox()
        {
            CLIPStatusNotification.LogMessageToFile("[AlertMessageDialogBox::errorMessageBox()] Method started");

            MessageBox.Show("Please reboot your CLIP.", "Critical Warning", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
        }
    }
}
