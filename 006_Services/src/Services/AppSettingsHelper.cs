/*
 * Reads settings through an injected IConfiguration, writes values back into the appsettings.json
 * beside the running assembly, and decrypts encrypted setting strings. A write loads the whole
 * file as a Newtonsoft token tree, walks a colon-separated key down to its last segment, sets that
 * leaf, and rewrites the file indented. A read returns the caller's default when the section is
 * absent, null or not convertible. Decryption takes "ivhex:cipherhex" and turns both halves into
 * bytes with FromHexString.
 */
using Microsoft.Extensions.Configuration;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Security.Cryptography;
using System.Text;

namespace Services
{
    public class AppSettingsHelper
    {
        public IConfiguration Configuration { get; }

        public AppSettingsHelper(IConfiguration configuration)
        {
            Configuration = configuration;
        }

        public static void AddOrUpdateAppSetting<T>(string sectionPathKey, T value)
        {
            try
            {
                // the appsettings.json file must be located in the execution path
                var filePath = Path.Combine(AppContext.BaseDirectory, "appsettings.json");
                var json = File.ReadAllText(filePath);
                // Without a target type this yields a JObject for an object-shaped file, so the
                // string indexers below work.
                dynamic jsonObj = JsonConvert.DeserializeObject(json);

                SetValueRecursively(sectionPathKey, jsonObj, value);

                string output = Newtonsoft.Json.JsonConvert.SerializeObject(jsonObj, Newtonsoft.Json.Formatting.Indented);
                File.WriteAllText(filePath, output);
            }
            catch (Exception ex)
            {
                // Failures are only printed, so the caller cannot tell whether the file changed.
                Console.WriteLine("Error writing app settings | {0}", ex.Message);
            }
        }

        private static void SetValueRecursively<T>(string sectionPathKey, dynamic jsonObj, T value)
        {
            // split the string at the first ':' character
            var remainingSections = sectionPathKey.Split(":", 2);

            // For "ConnectionStrings:manager" the split gives "ConnectionStrings" and "manager",
            // so this call descends into jsonObj["ConnectionStrings"] and the next one sets
            // "manager" there; a missing middle section makes that indexing fail into the caller's
            // catch.
            var currentSection = remainingSections[0];
            if (remainingSections.Length > 1)
            {
                // continue with the procress, moving down the tree
                var nextSection = remainingSections[1];
                SetValueRecursively(nextSection, jsonObj[currentSection], value);
            }
            else
            {
                // Only int[] is converted with JArray.FromObject; any other value relies on the
                // dynamic indexer converting it to a JToken.
                if (value is int[])
                {
                    jsonObj[currentSection] = JArray.FromObject(value);
                }
                else
                {
                    jsonObj[currentSection] = value;
                }
            }
        }

        public T ReadAppSetting<T>(string searchKey, T defaultValue = default)
        {
            // Exists is true for a section with a value or with children, so missing keys skip
            // conversion.
            var exists = Configuration.GetSection(searchKey).Exists();

            if (exists)
            {
                try
                {
                    return Configuration.GetValue<T>(searchKey) ?? defaultValue;
                }
                catch (Exception ex)
                {
                    // When value is int[], T will not valid and throw an exception -> fallback
                }
            }

            return defaultValue;
        }

        public static string? GetDecryptedAppSetting(string cipherText)
        {
            byte[] cipher;
            // Its UTF-8 bytes become the AES key, whose length must be 16, 24 or 32 bytes.
            string key = "REPLACE_WITH_32_CHAR_SECRET_KEY!";
            try
            {
                using Aes? aesAlg = Aes.Create();
                if (aesAlg == null) throw new InvalidOperationException("Aes provider is not available.");
                aesAlg.Key = Encoding.UTF8.GetBytes(key);
                // A value without ':' fails on split[1] and returns null through the catch; parts
                // after a second ':' are ignored.
                var split = cipherText.Split(':');
                var iv = FromHexString(split[0]);
                aesAlg.IV = iv;
                cipher = FromHexString(split[1]);
                using var transform = aesAlg.CreateDecryptor();
                // Aes.Create defaults to CBC with PKCS7 padding, so a wrong key, IV or padding
                // ends in the catch and null.
                return Encoding.UTF8.GetString(transform.TransformFinalBlock(cipher, 0, cipher.Length));
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
                return null;
            }

        }
        public static byte[] FromHexString(string hexString)
        {
            // Two hex digits make one byte, e.g. "0aFF" gives 0x0A and 0xFF; an odd trailing digit
            // is dropped.
            var bytes = new byte[hexString.Length / 2];
            for (var i = 0; i < bytes.Length; i++)
            {
                bytes[i] = Convert.ToByte(hexString.Substring(i * 2, 2), 16);
            }
            return bytes;
        }
    }
}
