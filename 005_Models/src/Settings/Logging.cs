/*
 * Binds the Logging settings section: general log levels plus those for the EventLog provider.
 */
using System.Text.Json.Serialization;

namespace Models.Settings
{
    public struct Logging
    {
        [JsonPropertyName("LogLevel")]
        public LogLevel LogLevel { get; set; }

        [JsonPropertyName("EventLog")]
        public EventLog EventLog { get; set; }
    }
}
