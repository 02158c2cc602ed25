/*
 * Encrypts and decrypts strings with Rijndael in CBC mode and PKCS7 padding, using a key and IV
 * built from strings. Plaintext is handled as UTF-16 bytes and ciphertext travels as Base64.
 */
using System;


class DotNetAESCrypt_Impl
{
    byte[] _key;
    byte[] _initVec;
    
    System.Text.UnicodeEncoding _unicode;

    System.Security.Cryptography.RijndaelManaged _rijndaelManaged;
    System.Security.Cryptography.ICryptoTransform _encryptor;
    System.Security.Cryptography.ICryptoTransform _decryptor;
    
    /// <summary>
    /// Copies the raw in-memory UTF-16 bytes of the string, not one byte per character. The byte
    /// count is the character count capped at maxSize. A 16-character key gives 16 bytes, which are
    /// the two-byte units of its first 8 characters. A 10-character key gives 10 bytes, from its
    /// first 5 characters.
    /// </summary>
    private void stringToSizedByteArr(string sIn, ref byte[] rOut, int maxSize)
    {
        int iSize = sIn.Length;
        if(0 < maxSize && maxSize < iSize) iSize = maxSize;

        byte[] binOut = new System.Byte[iSize];
        rOut = binOut;

        System.Buffer.BlockCopy(
                                    sIn.ToCharArray(), 
                                    0, 
                                    binOut, 
                                    0, 
                                    iSize
                                );
    }
    
    
    public DotNetAESCrypt_Impl(string key, string initVec)
    {
        stringToSizedByteArr(key, ref _key, 16);
        stringToSizedByteArr(initVec, ref _initVec, 16);

        _rijndaelManaged =  new System.Security.Cryptography.RijndaelManaged();
       _rijndaelManaged.Mode = System.Security.Cryptography.CipherMode.CBC;
       _rijndaelManaged.Padding =  System.Security.Cryptography.PaddingMode.PKCS7;

        // A key or IV shorter than 16 bytes is rejected when the transforms are created. The
        // exception is swallowed and the transforms stay null, so both public methods then return
        // null.
        try
        {
            _encryptor = _rijndaelManaged.CreateEncryptor(_key, _initVec);
            _decryptor = _rijndaelManaged.CreateDecryptor(_key, _initVec);
        }
        catch(Exception ){}
        
        _unicode = new System.Text.UnicodeEncoding();
    }
    
    
    /// <summary>
    /// Returns null for null or empty input. Example: 5 characters become 10 UTF-16 bytes, PKCS7
    /// pads them to one 16-byte block, and Base64 renders that as 24 characters.
    /// </summary>
    public string encryptUnicodeToBase64(string sIn)
    {
        if(null == sIn || 0 == sIn.Length) return null;
        
        byte[] binIn = _unicode.GetBytes(sIn);
        if(null == _encryptor) return null;

        return System.Convert.ToBase64String(_encryptor.TransformFinalBlock(binIn, 0, binIn.Length));
    }

    public string decryptBase64ToUnicode(string sIn)
    {
        if(null == sIn || 0 == sIn.Length) return null;
        if(null == _decryptor) return null;

        
        // Invalid Base64, or ciphertext that fails padding checks, throws here; nothing catches it
        // in this method.
        byte[] binIn = System.Convert.FromBase64String(sIn);
        byte[] binOut = _decryptor.TransformFinalBlock(binIn, 0, binIn.Length);

        return _unicode.GetString(binOut);
    }

}
