/*
 * Encrypts text with AES using the raw UTF-8 bytes of a key string, and returns Base64 of the
 * random IV followed by the ciphertext; Decrypt splits that back apart. The layout matches
 * AES_versschlüsseln, but the key is not hashed here, so the two outputs are not interchangeable.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

public static class EncryptionHelper
{
	public static string Encrypt(string clearText, string key)
	{
		using (Aes aesAlg = Aes.Create())
		{
			// The key string must encode to 16, 24 or 32 bytes, or creating the transform throws.
			byte[] keyBytes = Encoding.UTF8.GetBytes(key);
			byte[] ivBytes = aesAlg.IV;
			using (ICryptoTransform encryptor = aesAlg.CreateEncryptor(keyBytes, ivBytes))
			using (MemoryStream msEncrypt = new MemoryStream())
			{
				using (CryptoStream csEncrypt = new CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write))
				using (StreamWriter swEncrypt = new StreamWriter(csEncrypt))
				{
					swEncrypt.Write(clearText);
				}
				// The writers are disposed before this point, which flushes the final padded block
				// into msEncrypt.
				int ivLength = aesAlg.IV.Length;
				byte[] encryptedData = msEncrypt.ToArray();

				byte[] combinedData = new byte[ivLength + encryptedData.Length];
				Buffer.BlockCopy(aesAlg.IV, 0, combinedData, 0, ivLength);
				Buffer.BlockCopy(encryptedData, 0, combinedData, ivLength, encryptedData.Length);

				return Convert.ToBase64String(combinedData);
			}
		}
	}

	public static string Decrypt(string encryptedText, string key)
	{
		using Aes aesAlg = Aes.Create();
		byte[] combinedData = Convert.FromBase64String(encryptedText);
		// The Aes IV length is 16 bytes, so that many leading bytes are the IV and the rest is
		// ciphertext.
		byte[] ivBytes = new byte[aesAlg.IV.Length];
		byte[] encryptedData = new byte[combinedData.Length - ivBytes.Length];

		Buffer.BlockCopy(combinedData, 0, ivBytes, 0, ivBytes.Length);
		Buffer.BlockCopy(combinedData, ivBytes.Length, encryptedData, 0, encryptedData.Length);

		byte[] keyBytes = Encoding.UTF8.GetBytes(key);
		using ICryptoTransform decryptor = aesAlg.CreateDecryptor(keyBytes, ivBytes);
		using MemoryStream msDecrypt = new MemoryStream(encryptedData);
		using CryptoStream csDecrypt = new CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read);
		using StreamReader srDecrypt = new StreamReader(csDecrypt);
		return srDecrypt.ReadToEnd();
	}
}
