/*
 * Decrypts Base64 text whose first 16 bytes are the IV and the rest AES ciphertext, with the key
 * taken from the MD5 hash of the password. It uses the same layout and key rule as
 * AES_versschlüsseln, so it reads that class's output.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace TelviMex.Basic.Helper;

public class AESOldHelper
{
    public string Entschluesseln(string text, string passwort)
    {
        try
        {
            RijndaelManaged aesCryptor = new RijndaelManaged();
            int IVLength = 16;

            MD5CryptoServiceProvider md5Hash = new MD5CryptoServiceProvider();
            var CryptKey = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(passwort));
            md5Hash.Clear();

            MemoryStream msDecrypt = new MemoryStream(Convert.FromBase64String(text));
            var IV = new byte[16];
            msDecrypt.Read(IV, 0, IVLength);
            aesCryptor.IV = IV;
            aesCryptor.Key = CryptKey;
            using (CryptoStream csDecrypt = new CryptoStream(msDecrypt, aesCryptor.CreateDecryptor(), CryptoStreamMode.Read))
            {
                using (MemoryStream finalDecryptedText = new MemoryStream())
                {
                    byte[] buffer = new byte[1024];
                    int bytesRead;

                    do
                    {
                        // Copies in 1024-byte chunks until Read returns 0; the last pass writes
                        // zero bytes.
                        bytesRead = csDecrypt.Read(buffer, 0, buffer.Length);
                        finalDecryptedText.Write(buffer, 0, bytesRead);
                    } while (bytesRead > 0);

                    return Encoding.UTF8.GetString(finalDecryptedText.ToArray());
                }
            }
        }
        catch (Exception ex)
        {
            // Any failure, including a wrong password, gives an empty string.
            return "";
        }
    }
}
