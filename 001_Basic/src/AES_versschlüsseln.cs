/*
 * Encrypts and decrypts text with AES under a key taken from the MD5 hash of a password, and reads
 * and writes files that hold such text. Verschlüsseln emits Base64 of a random 16-byte IV followed
 * by the ciphertext, and Entschlüsseln reads that layout back. The two file methods pair them with
 * one fixed password, so what datei_schreiben writes is what datei_lesen expects.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

public class AES_versschlüsseln
{

	public string Verschlüsseln(string text, string passwort)
	{
		RijndaelManaged aesCryptor = new RijndaelManaged();

		MD5CryptoServiceProvider md5Hash = new MD5CryptoServiceProvider();
		// MD5 yields 16 bytes, so the key is AES-128 whatever the password length.
		byte[] CryptKey = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(passwort));
		md5Hash.Clear();

		aesCryptor.Key = CryptKey;
		aesCryptor.GenerateIV();
		byte[] IV = aesCryptor.IV;
		MemoryStream msEncrypt = new MemoryStream();
		// The IV goes first in the output so the decryptor can read it back; without it the random
		// IV would be lost.
		msEncrypt.Write(IV, 0, IV.Length);
		CryptoStream csEncrypt = new CryptoStream(msEncrypt, aesCryptor.CreateEncryptor(), CryptoStreamMode.Write);
		byte[] before = Encoding.UTF8.GetBytes(text);
		csEncrypt.Write(before, 0, before.Length);
		// Pads and writes the last block before ToArray. For example, 5 text bytes become 16
		// cipher bytes, 32 with the IV, which is 44 Base64 characters.
		csEncrypt.FlushFinalBlock();

		string result = Convert.ToBase64String(msEncrypt.ToArray());
		csEncrypt.Close();
		aesCryptor.Clear();
		return result;
	}

	public string Entschlüsseln(string text, string passwort)
	{
		try
		{
			Aes aesCryptor = Aes.Create();
			int IVLength = 16;

			MD5 md5Hash = MD5.Create();
			byte[] CryptKey = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(passwort));
			md5Hash.Clear();

			MemoryStream msDecrypt = new MemoryStream(Convert.FromBase64String(text));
			byte[] IV = new byte[16];
			msDecrypt.Read(IV, 0, IVLength);
			aesCryptor.IV = IV;
			aesCryptor.Key = CryptKey;
			aesCryptor.Padding = PaddingMode.PKCS7;

			CryptoStream csDecrypt = new CryptoStream(msDecrypt, aesCryptor.CreateDecryptor(), CryptoStreamMode.Read);
			string decrypted = new StreamReader(csDecrypt, Encoding.UTF8).ReadToEnd();
			csDecrypt.Close();
			aesCryptor.Clear();
			return decrypted;
		}
		catch (Exception ex)
		{
			// A wrong password, bad Base64 or corrupt data all end here and yield an empty string,
			// which looks the same as empty plaintext.
			return "";
		}
	}

	public string datei_lesen(string pfad)
	{
		if (!Directory.Exists(Path.GetDirectoryName(pfad)))
		{
			Directory.CreateDirectory(Path.GetDirectoryName(pfad));
		}
		if (File.Exists(pfad))
		{
			FileStream fs = new FileStream(pfad, FileMode.Open);
			StreamReader sr = new StreamReader(fs);
			var decrypted = Entschlüsseln(sr.ReadToEnd(), "PLACEHOLDER_FILE_PASSWORD");
			sr.Close();
			return decrypted;
		}
		else
		{
			return "";
		}
	}

	public void datei_schreiben(string pfad, string inhalt)
	{
		if (!Directory.Exists(Path.GetDirectoryName(pfad)))
		{
			Directory.CreateDirectory(Path.GetDirectoryName(pfad));
		}
		if (File.Exists(pfad))
		{
			try
			{
				File.Delete(pfad);
			}
			catch (Exception ex)
			{
			}
		}

		FileStream fs = new FileStream(pfad, FileMode.Create);
		StreamWriter sw = new StreamWriter(fs);
		sw.Write(Verschlüsseln(inhalt, "PLACEHOLDER_FILE_PASSWORD"));
		sw.Close();
	}

}
