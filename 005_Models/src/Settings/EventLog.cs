/*
 * Binds the EventLog logging section, holding its per-category log levels.
 */
using System.Text.Json.Serialization;

namespace Models.Settings
{
    public struct EventLog
    {
        [JsonPropertyName("LogLevel")]
        public LogLevel LogLevel { get; set; }
    }
}
