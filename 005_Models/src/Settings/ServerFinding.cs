using Swashbuckle.AspNetCore.Annotations;
using System.Text.Json.Serialization;

namespace Models.Settings
{
    /// <summary>
    /// Settings that mobile devices use to find and label this server on the network.
    /// </summary>
    public struct ServerFinding
    {
        /// <summary>
        /// Ob mobile Apps den Server automatisch finden sollen
        /// </summary>
        [SwaggerSchema("Ob Server von Geräten automatisch im Netzwerk gefunden werden soll")]
        [JsonPropertyName("FindAutomatically")]
        public bool FindAutomatically { get; set; }

        /// <summary>
        /// ein Servername
        /// </summary>
        [SwaggerSchema("Name der auf Mobilen Geräten angezeigt werden soll")]
        [JsonPropertyName("ServerName")]
        public string ServerName { get; set; }

        /// <summary>
        /// Wenn in unserem Netzwerk, dass unsere erreichbaren Server die Domain mit .local tragen, TLD soll nicht sichtbar sein
        /// </summary>
        [SwaggerSchema("Wenn Server nur über Domain erreicht werden kann")]
        [JsonPropertyName("DomainName")]
        public string DomainName { get; set; }

        /// <summary>
        /// Server port auf den der Server lauscht
        /// </summary>
        [SwaggerSchema("Port auf dem Server läuft")]
        [JsonPropertyName("ServerPort")]
        public int ServerPort { get; set; }
    }
}
