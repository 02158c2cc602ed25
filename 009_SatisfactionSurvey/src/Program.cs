using System;
using System.Windows.Forms;
using System.Threading;
using System.Globalization;
using System.IO;

namespace SatisfactionSurvey
{
    /// <summary>
    /// The checks in Main run in a fixed order: single instance, process architecture, enable flag,
    /// once-per-day date, date window. Only then is the form shown.
    /// </summary>
    static class Program
    {
        // mutex for avoiding the start of more than once instance of the application
        private static Mutex _m;

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            try
            {
                if (!IsSingleInstance())
                {
                    LogMessageToFile("[Program::Main()] More than one application instance have been launched");
                    return;
                }


                if (!Is32Or64BitProcessor())
                {
                    LogMessageToFile("[Program::Main()] The application is running on not 32 bit processor");
                    return;
                }

                // "dd/MM/yyyy" with "/" follows the current culture's date separator. Fixing the
                // culture to en-GB keeps that separator as "/", so the config dates and the date
                // written back parse and format the same way on every machine.
                Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("en-gb");

                ParseConfigFile parseFile = new ParseConfigFile();
                // verify is the show survey dialog box is allowed in config file
                string strTagValue = "";
                bool bConfigRead = parseFile.getGeneralData("ShowSurvay", out strTagValue);
                if (!bConfigRead || strTagValue != "true")
                {
                    LogMessageToFile("[Program::Main()] Survey dialog box will not be displayed because it is not allowed from the Survey configuration file.");
                    return;
                }


                // start date must always be smaller than the end date!!!
                DateTime LastdateStarted = DateTime.Today.AddDays(-1);
                string strLastDateStarted;
                bConfigRead = parseFile.getGeneralData("LastDateShowSurvay", out strLastDateStarted);
                if (!bConfigRead)
                {
                    LogMessageToFile("[Program::Main()] Survey dialog box will not be displayed because last running date is missing from config file or has a bad format");
                    return;
                }

                // ParseExact throws FormatException on a malformed date. The outer catch logs it
                // and the dialog is not shown.
                LastdateStarted = DateTime.ParseExact(strLastDateStarted,"dd/MM/yyyy", CultureInfo.CurrentCulture);
                if(LastdateStarted == DateTime.Today)
                {
                    LogMessageToFile("[Program::Main()] Survey dialog box will not be displayed because it was already started today.");
                    return;
                }

                // Today's date is saved before the date window is checked. A day outside the
                // window still counts as shown, and failing to save is only logged, so the run
                // continues.
                if (!parseFile.setGeneralData("LastDateShowSurvay", DateTime.Today.ToString("dd/MM/yyyy", CultureInfo.CurrentCulture)))
                {
                    LogMessageToFile("Program::Main()] Cannot set last application starting date in Survey configuration file");
                }
                
                string strStartDate = "";
                string strEndDate = "";
                bConfigRead = parseFile.getGeneralData("StartDate", out strStartDate) && parseFile.getGeneralData("EndDate", out strEndDate);
                if (!bConfigRead)
                {
                    LogMessageToFile("Program::Main()] Survey dialog box will not be displayed because start or end date is missing from config file or has a bad format.");
                    return;
                }

                // If EndDate is earlier than StartDate, no day can pass the test below and the
                // dialog never shows.
                DateTime StartDate = DateTime.ParseExact(strStartDate, "dd/MM/yyyy", CultureInfo.CurrentCulture);

                DateTime EndDate = DateTime.ParseExact(strEndDate, "dd/MM/yyyy", CultureInfo.CurrentCulture);
                // Both bounds are inclusive. For example, a window of 01/03/2020 to 31/03/2020
                // shows the dialog on both the 1st and the 31st.
                if (!bConfigRead || DateTime.Today < StartDate || DateTime.Today > EndDate)
                {
                    LogMessageToFile("[Program::Main()] Survey dialog box will not be displayed because the present day is not included in the config date interval ");
                    return;
                }

                // Changing the current directory here moves the base of every relative path used
                // afterwards, including the log and the translation file.
                Environment.CurrentDirectory = Path.GetDirectoryName(Application.ExecutablePath);
                Application.EnableVisualStyles();
                Application.SetCompatibleTextRenderingDefault(false);
                Application.Run(new SurveyDialogBox());

            }
            catch (Exception e)
            {
                LogMessageToFile("[Program::Main()] Exception in application: " + e.Message);
            }

        }


        /// <summary>
        /// Check if there are more than one instances opened
        /// </summary>
        /// <returns>true - only one instance was opened, false - more than one instance</returns>
        static bool IsSingleInstance()
        {
            bool bCreatedNew;
            try
            {
                // Try to open existing mutex.
                Mutex.OpenExisting("SatisfactionSurvey");
                LogMessageToFile("[Program::IsSingleInstance()] The application instance has already been launched.");
                // If it succeded to open mutex the it terminates the current application.
                return false;
            }
            catch
            {
                // The mutex is held in the static field so it stays owned for the life of the
                // process. Any failure of OpenExisting, not only a missing mutex, leads to
                // creating it; another instance that created it first leaves this one out.
                _m = new Mutex(true, "SatisfactionSurvey", out bCreatedNew);
            }
            return bCreatedNew;
        }

         
        /// <summary>
        ///  Verify if the processor is 32 bit or 64 bit running in 32 bit platform
        /// </summary>
        public static bool Is32Or64BitProcessor()
        {
            LogMessageToFile("[Program::Is32Or64BitProcessor()] method started ");
            // PROCESSOR_ARCHITECTURE describes the current process. It is "x86" for a 32-bit
            // process on either a 32-bit or a 64-bit Windows.
            var CPUArch = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE"); // x86 if 32bit
            var WowArch = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432"); // AMD64 if 64bit
            if (CPUArch == "x86") //check 32-bit processor
            {
                // PROCESSOR_ARCHITEW6432 is set only for a 32-bit process under WOW64. Null means
                // a 32-bit OS, "AMD64" means x64. Any other value, and any 64-bit process, returns
                // false.
                if (WowArch == null || WowArch == "AMD64") //check 32-bit and 64-bit OS
                {
                    LogMessageToFile("[Program::Is32Or64BitProcessor()] The processor is 32 or 64 bit");
                    return true;
                }
            }
            LogMessageToFile("[Program::Is32Or64BitProcessor()] The processor is not 32 or 64 bit"); 
            return false;
        }


 
        /// <summary>
        /// Write message to existing Log file, global writing to log file function
        /// </summary>
        /// <param name="msg">
        ///     The message to write to log
        /// </param>
        public static void LogMessageToFile(string msg)
        {
            try
            {
                // Write to log
                string ConfigPath = @"..\..\Data\User\Logs\";
                if (!Directory.Exists(ConfigPath))
                {
                    Directory.CreateDirectory(ConfigPath);
                }
                // Opening in append mode adds to the file rather than replacing it.
                StreamWriter sw = new StreamWriter(ConfigPath + "LogSatisfactionSurvey.txt", true);
                // DateTime.Today has no time part, so every entry carries midnight of the current
                // day.
                sw.WriteLine(DateTime.Today.ToString() + " : " + msg);
                sw.Flush();
                sw.Close();
            }
            catch
            {
                // Any failure to write the log is swallowed, so logging can never stop the
                // application.
                Console.Write("Cannot write to log file");
            }
        }
    }
}
