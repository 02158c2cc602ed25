// Stand-in for the battery reading of System.Windows.Forms.SystemInformation.PowerStatus, which
// Mono leaves unimplemented. Compiled into RENTADEX, where SystemInfo finds it before the Windows
// Forms type. The charge comes from the BATTERY_LIFE_PERCENT environment variable (0 to 100).
using System;
using System.Globalization;

namespace RENTADEX.Utility
{
    internal static class SystemInformation
    {
        internal static BatteryStatus PowerStatus
        {
            get { return new BatteryStatus(); }
        }

        internal class BatteryStatus
        {
            /// <summary>
            /// The charge as a fraction from 0 to 1, as Windows Forms gives it.
            /// </summary>
            public float BatteryLifePercent
            {
                get { return float.Parse(Environment.GetEnvironmentVariable("BATTERY_LIFE_PERCENT"), CultureInfo.InvariantCulture) / 100; }
            }
        }
    }
}
