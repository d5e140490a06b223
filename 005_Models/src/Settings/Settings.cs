/*
 * Mirrors appsettings.json in the process's current directory as one value type that can reload
 * itself from that file and write itself back. loadSettings deserializes the whole file and
 * replaces every field of the struct at once. saveSettings serializes the current fields as
 * indented JSON, overwriting the file. Names map through JsonPropertyName, so Webconfig is stored
 * under Konfiguration.
 */
using System.IO;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading.Tasks;

namespace Models.Settings
{
    public struct Settings
    {
        [JsonPropertyName("Logging")]
        public Logging Logging { get; set; }

        [JsonPropertyName("AllowedHosts")]
        public string AllowedHosts { get; set; }

        [JsonPropertyName("LicenseKey")]
        public string LicenseKey { get; set; }

        [JsonPropertyName("TicketsystemDBTypes")]
        public string TicketsystemDBTypes { get; set; }

        [JsonPropertyName("ManagerDBTypes")]
        public string ManagerDBTypes { get; set; }

        [JsonPropertyName("ServerFinding")]
        public ServerFinding ServerFinding { get; set; }

        [JsonPropertyName("ConnectionStrings")]
        public ConnectionStrings ConnectionStrings { get; set; }

        [JsonPropertyName("Konfiguration")]
        public WebConfig Webconfig { get; set; }

        [JsonPropertyName("JwtConfig")]
        public JwtConfig JwtConfig { get; set; }
        /// <summary>
        /// Pfad zum lokalen Ticketsystem Desktop (Wenn hinterlegt kann aus Server gesteuert werden)
        /// </summary>
        [JsonPropertyName("TicketsystemDesktopPath")]
        public string TicketsystemDesktopPath { get; set; }
        [JsonPropertyName("FilePathReplace")]
        public FilePathReplace filePathReplace { get; set; }

        public void loadSettings()
        {
            string strValue = File.ReadAllText(Directory.GetCurrentDirectory() + "/appsettings.json");
            // Overwrites the variable the method was called on. Called through a property or a
            // readonly field, only a temporary copy changes.
            this = JsonSerializer.Deserialize<Settings>(strValue);
        }
        public async Task saveSettings()
        {
            // With append: false the file is truncated, so the old content is replaced rather than
            // extended.
            using (StreamWriter streamWriter = new StreamWriter(Directory.GetCurrentDirectory() + "/appsettings.json", append: false))
            {
                await JsonSerializer.SerializeAsync(streamWriter.BaseStream, this, new JsonSerializerOptions { WriteIndented = true });
            }
        }
    }
}
