using Models.Licence;
using Swashbuckle.AspNetCore.Annotations;

namespace Models.User
{
    /// <summary>
    /// Returned when a login fails for licence reasons; Message holds the error text and data holds
    /// the details.
    /// </summary>
    public struct LoginLicenceResponse
    {
        /// <summary>
        /// Fehlermeldung
        /// </summary>
        [SwaggerSchema("Fehlermeldung")]
        public string Message { get; set; }

        /// <summary>
        /// Anmeldedaten
        /// </summary>
        [SwaggerSchema("Daten")]
        public LoginLicenceDataResponse data { get; set; }
    }

    /// <summary>
    /// type is "license" for a licence fault or "devices" when too many devices use one account;
    /// devices is meaningful only for "devices".
    /// </summary>
    public struct LoginLicenceDataResponse
    {
        /// <summary>
        /// Art des Fehlers Lizenz oder zu viele Geräte auf einem Account angemeldet
        /// </summary>
        [SwaggerSchema("Lizenz-Feler type; license = Lizenz fehler; devices = Zu viele Geräte mit einem Account")]
        public string type { get; set; }
        /// <summary>
        /// Liste der Geräte die schon am account angemeldet sind
        /// </summary>
        [SwaggerSchema("Nur wenn type = devices ist; Alle Geräte die angemeldet sind")]
        public LicenseLogin[] devices { get; set; }
    }
}
