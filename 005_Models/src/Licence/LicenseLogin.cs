using Swashbuckle.AspNetCore.Annotations;
using System;

namespace Models.Licence
{
    /// <summary>
    /// Accounts die an der Lizenz dran angemeldet sind
    /// </summary>
    public class LicenseLogin
    {
        /// <summary>
        /// A device registered on a licence with the date it was added; these make up the device
        /// list returned on login.
        /// </summary>
        public LicenseLogin(int id, string deviceDescription, DateTime date)
        {
            Id = id;
            DeviceDescription = deviceDescription;
            Date = date;
        }
        /// <summary>
        /// Identifier des Gerätes die von der Lizenz kommen
        /// </summary>
        [SwaggerSchema("Identifier des Gerätes")]
        public int Id { get; set; }
        /// <summary>
        /// Geräte Bezeichnung
        /// </summary>
        [SwaggerSchema("Bezeichnu des Gerätes")]
        public string DeviceDescription { get; set; }
        /// <summary>
        /// Datum wo Gerät zu Lizenz hinzugefügt wurde
        /// </summary>
        [SwaggerSchema("Datum an dem Gerät hinzugefügt wurde")]
        public DateTime Date { get; set; }
    }
}
