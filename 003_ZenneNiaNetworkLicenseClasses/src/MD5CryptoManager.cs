/*
 * Encrypts a string to Base64 text and decrypts it back using TripleDES in ECB mode with PKCS7
 * padding. The key is either the MD5 hash of a passphrase or the passphrase's raw UTF-8 bytes.
 * Both methods derive the key the same way, so a value only round-trips when Decrypt gets the same
 * pass and useHashing flag that Encrypt used.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace ZenneNia.NetworkLicense.Classes
{
    public class MD5CryptoManager
    {
        #region Methods (2) 

        // Public Methods (2) 

        public static string Encrypt(string toEncrypt, bool useHashing, string pass)
        {
            byte[] keyArray;
            byte[] toEncryptArray = Encoding.UTF8.GetBytes(toEncrypt);

            if (useHashing)
            {
                MD5CryptoServiceProvider hashmd5 = new MD5CryptoServiceProvider();
                // MD5 yields 16 bytes, which is a valid two-key TripleDES length, so any
                // passphrase works when hashing is on.
                keyArray = hashmd5.ComputeHash(Encoding.UTF8.GetBytes(pass));

                hashmd5.Clear();
            }
            else
                keyArray = Encoding.UTF8.GetBytes(pass);

            TripleDESCryptoServiceProvider tdes = new TripleDESCryptoServiceProvider();
            // Without hashing, the UTF-8 pass must itself be 16 or 24 bytes or the Key setter
            // throws; for example "abc" gives 3 bytes and fails.
            tdes.Key = keyArray;
            tdes.Mode = CipherMode.ECB;
            tdes.Padding = PaddingMode.PKCS7;

            ICryptoTransform cTransform = tdes.CreateEncryptor();
            // PKCS7 always adds 1 to 8 bytes, so 5 input bytes become 8 cipher bytes and 8 input
            // bytes become 16.
            byte[] resultArray = cTransform.TransformFinalBlock(toEncryptArray, 0, toEncryptArray.Length);
            tdes.Clear();

            return Convert.ToBase64String(resultArray, 0, resultArray.Length);
        }

        public static string Decrypt(string cipherString, bool useHashing, string pass)
        {
            byte[] keyArray;
            // Throws FormatException when cipherString is not valid Base64; a wrong key typically
            // fails at TransformFinalBlock when the padding is checked.
            byte[] toEncryptArray = Convert.FromBase64String(cipherString);

            if (useHashing)
            {
                MD5CryptoServiceProvider hashmd5 = new MD5CryptoServiceProvider();
                keyArray = hashmd5.ComputeHash(Encoding.UTF8.GetBytes(pass));

                hashmd5.Clear();
            }
            else
                keyArray = Encoding.UTF8.GetBytes(pass);

            TripleDESCryptoServiceProvider tdes = new TripleDESCryptoServiceProvider();
            tdes.Key = keyArray;
            tdes.Mode = CipherMode.ECB;
            tdes.Padding = PaddingMode.PKCS7;

            ICryptoTransform cTransform = tdes.CreateDecryptor();
            byte[] resultArray = cTransform.TransformFinalBlock(toEncryptArray, 0, toEncryptArray.Length);
            tdes.Clear();
            return Encoding.UTF8.GetString(resultArray);
        }

        #endregion Methods
    }
}
