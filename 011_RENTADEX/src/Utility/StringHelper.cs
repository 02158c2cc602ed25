/*
 * Keeps only bytes above 31, dropping control characters and zero padding, and decodes the rest as
 * ASCII. The kept bytes are compacted into the front of the caller's array, overwriting it.
 */
using System.Text;

namespace RENTADEX.Utility
{
    public class StringHelper
    {
        public static string GetString(byte[] byteArrayToConvertToString)
        {
            int c = 0;
            for (int i = 0; i < byteArrayToConvertToString.Length; i++)
                if (byteArrayToConvertToString[i] > 31)
                {
                    byteArrayToConvertToString[c] = byteArrayToConvertToString[i];
                    c++;
                }

            byte[] b = new byte[c];
            for (int i = 0; i < c; i++) b[i] = byteArrayToConvertToString[i];

            return Encoding.ASCII.GetString(b);
        }
    }
}
