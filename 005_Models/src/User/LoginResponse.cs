using Swashbuckle.AspNetCore.Annotations;

namespace Models.User
{
    /// <summary>
    /// The refresh token is used to obtain a new access token once the current one expires.
    /// </summary>
    public struct LoginResponse
    {
        /// <summary>
        /// Access Token zum authentifizieren
        /// </summary>
        [SwaggerSchema("Token zum Authentifizieren")]
        public string accessToken { get; set; }
        /// <summary>
        /// Refresh Token zum erneuern des Access Tokens
        /// </summary>
        [SwaggerSchema("Token für neuen AccessToken")]
        public string refreshToken { get; set; }
    }
}
