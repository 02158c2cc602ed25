/*
 * Encrypts a string into a file and decrypts such a file back into a string, using one AES cipher
 * in CBC mode that is set up once in the static constructor. Encrypt and Decrypt share the
 * encryptor and decryptor built there, so a file can only be read back with the key and IV derived
 * in this class.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace ClipCfgMan
{
    class FileCrypt
    {
        static private ICryptoTransform encryptor;
        static private ICryptoTransform decryptor;

        static FileCrypt()
        {
            // The key is the SHA-256 hash of a fixed string, which gives 32 bytes (a 256-bit key).
            // The IV is the MD5 hash of a fixed string, which gives 16 bytes to match the 128-bit
            // block size.
            RijndaelManaged r = new RijndaelManaged();
            r.Mode = CipherMode.CBC;
            r.BlockSize = 128;
            r.GenerateKey();
            r.Key = new SHA256Managed().ComputeHash(Encoding.UTF8.GetBytes("PLACEHOLDER_SECRET"));
            r.GenerateIV();
            r.IV = new MD5CryptoServiceProvider().ComputeHash(Encoding.UTF8.GetBytes("PLACEHOLDER_SECRET"));
            encryptor = r.CreateEncryptor();
            decryptor = r.CreateDecryptor();
        }

        static internal void Encrypt(string input, string outputPath)
        {
            // FileMode.Create overwrites any existing file at outputPath.
            using (FileStream outStream = new FileStream(outputPath, FileMode.Create))
            {
                Trace.WriteLine(String.Format("Encrypting to {0}", outputPath));
                // The CryptoStream is disposed before the file stream, so the final padded block
                // is written before the file closes.
                using (CryptoStream cStream = new CryptoStream(outStream, encryptor, CryptoStreamMode.Write))
                {
                    byte[] byteData = Encoding.UTF8.GetBytes(input);
                    cStream.Write(byteData, 0, byteData.Length);
                }
            }
        }

        static internal string Decrypt(string input)
        {
            Trace.WriteLine(String.Format("Decrypting {0}", input));
            // Decrypt takes a file path, not ciphertext, and returns the decoded text of the whole
            // file.
            using (FileStream inStream = new FileStream(input, FileMode.Open))
            {
                using (CryptoStream cStream = new CryptoStream(inStream, decryptor, CryptoStreamMode.Read))
                {
                    StreamReader sr = new StreamReader(cStream);
                    return sr.ReadToEnd();
                }
            }
        }
    }
}
