namespace Models.Email
{
    /// <summary>
    /// Liste der Mailtemplates im manager die nicht deaktiviert sind
    /// </summary>
    public struct MailTemplate
    {
        /// <summary>
        /// Id des Mail-Templates
        /// </summary>
        public int Id { get; set; }

        /// <summary>
        /// Bezeichnung (zb. zusage Beratung)
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// Betreff der Mail
        /// </summary>
        public string Subject { get; set; }

    }
}
