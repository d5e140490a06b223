/*
 * Holds minimum log levels per category. The JSON key Microsoft.Hosting.Lifetime contains dots, so
 * it is mapped onto a property with a different name.
 */
using System.Text.Json.Serialization;

namespace Models.Settings
{
    public struct LogLevel
    {
        [JsonPropertyName("Default")]
        public string Default { get; set; }

        [JsonPropertyName("Microsoft")]
        public string Microsoft { get; set; }

        [JsonPropertyName("Microsoft.Hosting.Lifetime")]
        public string MicrosoftHostingLifetime { get; set; }
    }
}
