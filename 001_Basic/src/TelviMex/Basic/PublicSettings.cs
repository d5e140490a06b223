/*
 * Holds the program's settings as one lazily loaded shared instance, read from an encrypted JSON
 * file in a folder given to Initialize. Instance is null until Initialize runs. The first access
 * then loads settings.dat, or else converts a legacy Einstellungen.ini and saves it as
 * settings.dat, or else starts from defaults. The first two paths may take a font from Font.xml,
 * which is then deleted. SettingsPath is shared static state set during loading and reused by
 * SaveSettings.
 */
using System;
using System.IO;
using System.Text.Json;
using System.Xml.Serialization;
using TelviMex.Basic.DTO.Settings;
using TelviMex.Basic.Helper;

namespace TelviMex.Basic;

public class PublicSettings : PublicSettingsDTO
{
    public static string SettingsPath;
    /// <summary>
    /// This is passed straight to EncryptionHelper as the AES key, so its UTF-8 bytes must be 16,
    /// 24 or 32 long; changing it makes existing settings.dat files unreadable.
    /// </summary>
    private const string EncryptionKey = "PLACEHOLDER_KEY1";

    private static Lazy<PublicSettings> lazyInstance;

    // Hilfsmethode, um die Einstellungen aus der Datei zu laden
    private static PublicSettings LoadSettings(string path, bool createSettingsDat = false)
    {
        SettingsPath = path;
        var publicSettings = new PublicSettings();
        // With no path nothing is read and defaults are returned; SaveSettings would then fail on
        // the null path.
        if (SettingsPath is null)
        {
            Console.WriteLine("SettingsPath is null");
            return publicSettings;
        }

        var settingsPath = Path.Combine(SettingsPath, "settings.dat");

        if (File.Exists(settingsPath))
        {
            var encryptedJson = File.ReadAllText(settingsPath);
            var decryptedJson = EncryptionHelper.Decrypt(encryptedJson, EncryptionKey);
            // A decryption or JSON error is not caught here, so it surfaces from Instance.
            var settings = JsonSerializer.Deserialize<PublicSettings>(decryptedJson);
            Console.WriteLine("Settings loaded from settings.dat");
            return tryLoadDefaultFont(settings);
        }
        else
        {
            //Legacy Support, da wir ja von ini auf settings.dat umsteigen
            var oldSettingsPath = Path.Combine(SettingsPath, "Einstellungen.ini");
            if (File.Exists(oldSettingsPath))
            {
                var oldSettingsHelper = new OldSettingsHelper(oldSettingsPath);
                var oldSettings = oldSettingsHelper.LoadSettingsFromIniV2();
                oldSettings = tryLoadDefaultFont(oldSettings);

                if (createSettingsDat)
                {
                    // Writes settings.dat so the next start takes the first branch; the font from
                    // Font.xml is saved with it.
                    oldSettings.SaveSettings();
                }

                Console.WriteLine("Settings loaded from Einstellungen.ini");
                return oldSettings;
            }
        }

        Console.WriteLine("No settings file found, creating new settings");
        return publicSettings;
    }

    private static PublicSettings tryLoadDefaultFont(PublicSettings settings)
    {
        try
        {
            var fontpath = Path.Combine(SettingsPath, "Font.xml");
            if (File.Exists(fontpath))
            {
                // LoadOldFontSettings deletes Font.xml after reading it, so this takes effect
                // once. Errors are only logged, and the settings are then returned unchanged.
                settings.DefaultFont = LoadOldFontSettings(fontpath);
            }
        }
        catch (Exception e)
        {
            Console.WriteLine("Error loading font settings: " + e.Message);
        }

        return settings;
    }

    private static SerializableFont LoadOldFontSettings(string fontsettingspath)
    {
        if (File.Exists(fontsettingspath))
        {
            XmlSerializer serializer = new XmlSerializer(typeof(SerializableFont));
            SerializableFont deserializedFontInfo = null;
            using (FileStream fileStream = new FileStream(fontsettingspath, FileMode.Open))
            {
                deserializedFontInfo = (SerializableFont)serializer.Deserialize(fileStream);
            }

            try
            {
                File.Delete(fontsettingspath);
            }
            catch
            {
                Console.WriteLine("Error deleting old font settings file");
            }

            return deserializedFontInfo;
        }

        return new SerializableFont();
    }

    // Hier erstellen wir eine statische Initialisierungsmethode
    public static void Initialize(string path)
    {
        // Lazy<T> stellt sicher, dass die Instanz thread-sicher und nur bei Bedarf erstellt wird
        lazyInstance = new Lazy<PublicSettings>(() => { return LoadSettings(path, true); });
    }

    // Standard statische Klasseninstanz, jetzt lazy geladen
    public static PublicSettings Instance => lazyInstance?.Value;

    public string GetFormattedSettingsJSON()
    {
        var options = new JsonSerializerOptions
        {
            WriteIndented = true
        };

        // The result is indented and not encrypted, unlike the compact encrypted text that
        // SaveSettings writes.
        return JsonSerializer.Serialize(this, options);
    }

    public void SaveSettings()
    {
        var encryptedJson = EncryptionHelper.Encrypt(JsonSerializer.Serialize(this), EncryptionKey);
        File.WriteAllText(Path.Combine(SettingsPath, "settings.dat"), encryptedJson);
    }
}
