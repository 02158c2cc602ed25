using System;
using System.Globalization;
using System.IO;
using System.Windows.Forms;

namespace StatusNotification
{
    /// <summary>
    /// Shows the alert given on the command line and ends once its dialog is hidden.
    /// </summary>
    public static class CLIPStatusNotification
    {
        /// <summary>
        /// Arguments: alert type (A1 to A6), PC serial number, model reference, model, language,
        /// then the guarantee, obsolescence and end-of-rental dates as dd/MM/yyyy, "-" for none.
        /// </summary>
        [STAThread]
        public static int Main(string[] args)
        {
            LogMessageToFile("[CLIPStatusNotification::Main()] Started with: " + string.Join(" ", args));
            if (args.Length != 8)
            {
                LogMessageToFile("[CLIPStatusNotification::Main()] Expected 8 arguments: type serial modelRef model language guaranteeDate obsolescenceDate endOfRentalDate");
                return 1;
            }

            Application.EnableVisualStyles();
            AlertMessageDialogBox dialog = new AlertMessageDialogBox
            {
                m_strAlertType = args[0],
                m_strPCSerNum = args[1],
                m_strPCModRef = args[2],
                m_strPCMod = args[3],
                m_strLanguage = args[4],
                m_dtGuaranteeDate = parseDate(args[5]),
                m_dtObsolescenceDate = parseDate(args[6]),
                m_dtEndOfRentalDate = parseDate(args[7])
            };
            if (!dialog.build()) return 1;
            dialog.VisibleChanged += (sender, e) => { if (!dialog.Visible) Application.ExitThread(); };
            dialog.showAlertMessageDialogBox();
            Application.Run();
            return 0;
        }

        private static DateTime? parseDate(string strDate)
        {
            if (strDate == "-") return null;
            return DateTime.ParseExact(strDate, "dd/MM/yyyy", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Appends a dated line to the log file; a failure to write is swallowed.
        /// </summary>
        public static void LogMessageToFile(string msg)
        {
            try
            {
                string ConfigPath = @"..\..\Data\User\Logs\";
                if (!Directory.Exists(ConfigPath))
                {
                    Directory.CreateDirectory(ConfigPath);
                }
                using (StreamWriter sw = new StreamWriter(ConfigPath + "LogStatusNotification.txt", true))
                {
                    sw.WriteLine(DateTime.Now.ToString() + " : " + msg);
                }
            }
            catch
            {
                Console.Write("Cannot write to log file");
            }
        }
    }
}
