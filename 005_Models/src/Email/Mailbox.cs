namespace Models.Email
{
    /// <summary>
    /// Liste der Postfächer im manager die nicht deaktiviert sind
    /// </summary>
    public struct Mailbox
    {
        /// <summary>
        /// ID des Postfachs
        /// </summary>
        public int Id { get; set; }

        /// <summary>
        /// Bezeichnung des Postfachs
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// Zuordnung zu Template Id's die spezifisch für dieses Postfach sind
        /// </summary>
        public int TemplateId { get; set; }
    }
}
