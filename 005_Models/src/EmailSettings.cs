namespace Models
{
    /// <summary>
    /// Kleine Klasse für das ermitteln der Emaileinstellungen
    /// </summary>
    public struct EmailSettings
    {
        /// <summary>
        /// wird unterstützt?
        /// </summary>
        public bool IsCustom { get; set; }
        ///Emailadresse
        public string Mailaddress { get; set; }
        ///Sendername
        public string Sender { get; set; }
        /// Passwort
        public string Password { get; set; }
        /// SMTP Server
        public string Server { get; set; }
        ///Serverport
        public int Port { get; set; }
        /// SSL ?
        public bool SSL { get; set; }
    }
}
