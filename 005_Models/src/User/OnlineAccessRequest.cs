using Swashbuckle.AspNetCore.Annotations;

namespace Models.User
{
    /// <summary>
    /// Active true grants the contact person online access and false removes it; ServerURL forms
    /// the link in the mail.
    /// </summary>
    public struct OnlineAccessRequest
    {
        /// <summary>
        /// Identifier von der Kontaktperson
        /// </summary>
        [SwaggerSchema("Id der Kontaktperson aus Ticketsystem")]
        public int ContactPersonID { get; set; }
        /// <summary>
        /// Configurator aktiv
        /// </summary>
        [SwaggerSchema("true = Kontaktperson wird Onlinezugang gegeben; false = Kontaktperson wird Onlinezugang entfernt")]
        public bool Active { get; set; }
        /// <summary>
        /// url des servers für den link in der Mail
        /// </summary>
        [SwaggerSchema("URL des Servers für Link wo Ansprechpartner sein Passwort setzen kann")]
        public string ServerURL { get; set; }
    }
}
