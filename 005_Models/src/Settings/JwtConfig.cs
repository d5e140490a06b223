using Swashbuckle.AspNetCore.Annotations;
using System.Text.Json.Serialization;

namespace Models.Settings
{
    /// <summary>
    /// Secret signs and checks the tokens, so changing it makes every token already issued invalid.
    /// </summary>
    public struct JwtConfig
    {
        /// <summary>
        /// Passwort um Token zu erstellen und zu authentifizieren
        /// </summary>
        [SwaggerSchema("Passwort um JWT zu Authentifizieren")]
        [JsonPropertyName("Secret")]
        public string Secret { get; set; }
        /// <summary>
        /// Inhaber des Tokens
        /// </summary>
        [SwaggerSchema("Inhaber Name des JWT")]
        [JsonPropertyName("Issuer")]
        public string Issuer { get; set; }
    }
}
