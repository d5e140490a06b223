using Microsoft.AspNetCore.Mvc.ModelBinding;
using Swashbuckle.AspNetCore.Annotations;
using System.ComponentModel.DataAnnotations;

namespace Models.User
{
    /// <summary>
    /// Credentials plus a device description; the description names the device in the licence
    /// device list.
    /// </summary>
    public struct LoginRequest
    {
        /// <summary>
        /// Benutzername zur Anmeldung
        /// </summary>
        [SwaggerSchema("Benutzername des Mitarebiters")]
        public string username { get; set; }
        /// <summary>
        /// Passwort das eingegeben wird
        /// </summary>
        [SwaggerSchema("Passwort des Mitarebiters")]
        public string password { get; set; }
        /// <summary>
        /// Beschreibung des Gerätes
        /// </summary>
        [SwaggerSchema("Gerätebezeichnung woher die Anmeldung kommt")]
        public string deviceDescription { get; set; }
    }
}
