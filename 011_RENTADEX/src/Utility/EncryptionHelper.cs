/*
 * Hashes the string's UTF-16 little-endian bytes with MD5 and returns the digest as sixteen
 * hyphen-separated uppercase hex pairs.
 */
using System;
using System.Text;
using System.Security.Cryptography;

namespace RENTADEX.Utility
{
    public class EncryptionHelper
    {
        public static string GetHashValue(string cleanString)
        {
            byte[] encoded = new UnicodeEncoding().GetBytes(cleanString);
            return BitConverter.ToString((HashAlgorithm.Create("MD5")).ComputeHash(encoded));
        }
    }
}
