using Swashbuckle.AspNetCore.Annotations;
using System.Text.Json.Serialization;

namespace Models.Settings
{
    /// <summary>
    /// The manager connection string is only needed when a manager connection exists.
    /// </summary>
    public struct ConnectionStrings
    {
        /// <summary>
        /// Credentials to connect to ticketsystem with database
        /// </summary>
        [JsonPropertyName("ticketsystem")]
        public string ticketsystem { get; set; }
        /// <summary>
        /// Credentials to connect to ther Manager if there is a Manager connection
        /// </summary>
        [JsonPropertyName("manager")]
        public string manager { get; set; }
    }
}
