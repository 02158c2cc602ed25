/*
 * Demo commands for three device parts, picked by the first argument: the WMI serial number and
 * model, a probe file's name-to-ID-and-PIN mapping read back by ID, and an AES
 * encrypt-then-decrypt round trip. An unrecognised command returns 2.
 */
using System;

/// <summary>
/// 004 wmi | 004 probe FILE NAME ID PIN | 004 aes KEY IV TEXT
/// </summary>
static class DeviceInformationsExample
{
    public static int Run(string[] args)
    {
        switch (args[0])
        {
            case "wmi":
                CWMIDotNet_DotNet wmi = new CWMIDotNet_DotNet();
                // These strings start empty because they are passed by ref and must be assigned
                // first; they are printed only when the getter returns true.
                string serial = "", model = "";
                Console.WriteLine("serial number: " + (wmi.getWin32_BIOS__SerialNumber(ref serial) ? serial : "(none)"));
                Console.WriteLine("model: " + (wmi.getWin32_ComputerSystem__Model(ref model) ? model : "(none)"));
                return 0;
            case "probe":
                CDeviceInformationsFile_DotNet probes = new CDeviceInformationsFile_DotNet();
                probes.open(args[1]);
                // The arguments hold FILE, NAME, ID and PIN in places 1 to 4, so the ID and PIN
                // are bound to NAME here and then looked up by ID below.
                probes.setIDForName(args[3], args[2]);
                probes.setPinForName(args[4], args[2]);
                string[] ids = new string[0];
                probes.getKnownIDs(ref ids);
                Console.WriteLine("known IDs: " + string.Join(", ", ids));
                Console.WriteLine("probe " + args[3] + ": " + probes.getProbeNameForID(args[3]) + ", PIN " + probes.getPinForID(args[3]));
                return 0;
            case "aes":
                DotNetAESCrypt_Impl aes = new DotNetAESCrypt_Impl(args[1], args[2]);
                string encrypted = aes.encryptUnicodeToBase64(args[3]);
                Console.WriteLine("encrypted: " + (encrypted ?? "(null: key or IV of a wrong length)"));
                // Decryption runs only on a non-null result, so a failed encryption prints a
                // single line.
                if (encrypted != null) Console.WriteLine("decrypted: " + aes.decryptBase64ToUnicode(encrypted));
                return 0;
        }
        return 2;
    }
}
