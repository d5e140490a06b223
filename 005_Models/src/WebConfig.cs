using Models.User;
using System;
using Swashbuckle.AspNetCore.Annotations;

namespace Models
{
    /// <summary>
    /// WebConfig des Servers
    /// </summary>
    public class WebConfig
    {
        /// <summary>
        /// Server settings sent to clients; it is also stored in appsettings.json under the
        /// "Konfiguration" key of Settings.
        /// </summary>
        public WebConfig()
        {
        }
        /// <summary>
        /// Version des Servers
        /// </summary>
        [SwaggerSchema("Version des Servers")]
        public string Version { get; set; }
        /// <summary>
        /// Ob Server Standalone läuft
        /// </summary>
        [SwaggerSchema("Ob der Server Standalone ist")]
        public bool isStandalone { get; set; }
        /// <summary>
        /// Ob eine Manager-Anbindung besteht
        /// </summary>
        [SwaggerSchema("Ob eine Manager-Anbindung besteht")]
        public bool hasManagerConnection { get; set; }
        /// <summary>
        /// Ob Funktion CustomerLogin verfügbar ist
        /// </summary>
        [SwaggerSchema("ob Kundenanmeldung bei aktiviert ist")]
        public bool hasCustomerLogin { get; set; }
        /// <summary>
        /// Kontakt URL vom Kunden aus den Serverkonfigurationen
        /// </summary>
        [SwaggerSchema("Kontakt URL des Kunden")]
        public string Kontakt { get; set; }
        /// <summary>
        /// Impressum URL vom Kunden aus den Serverkonfigurationen
        /// </summary>
        [SwaggerSchema("Impressum des Kunden")]
        public string ImpressumURL { get; set; }
        /// <summary>
        /// Datenschutzerklärung URL vom Kunden aus den Serverkonfigurationen
        /// </summary>
        [SwaggerSchema("Datenschutzerklärung des Kunden")]
        public string DatenschutzerklaerungURL { get; set; }
        /// <summary>
        /// OpenAi ob aktiv
        /// </summary>
        [SwaggerSchema("OpenAI Active")]
        public bool OpenAiActive { get; set; }
        /// <summary>
        /// Versioncode von aktueller Version (Schema DDMMYY)
        /// </summary>
        [SwaggerSchema("Versioncode des Servers nach dem Schema DDMMYY")]
        public string VersionCode { get; set; }
        /// <summary>
        /// Mailoptionen für Kundenanmeldungen
        /// </summary>
        [SwaggerSchema("Kundenmailsendeoptionen")]
        public CustomerLoginMailSendState CustomerMailSend { get; set; }
        /// <summary>
        /// Ob Desktoppfad bei im Server eingetragen ist
        /// </summary>
        [SwaggerSchema("Ob ein Desktoppfad hinterlegt ist")]
        public bool hasDesktopPfad { get; set; }
    }
}
