namespace Models
{
    /// <summary>
    /// Klasse für Desktopbenachrichtigungen -> Die Daten sind in der Mail zu finden
    /// </summary>
    public struct DesktopNotification
    {
        /// <summary>
        /// Eindeutige Id
        /// </summary>
        public int Id { get; set; }
        /// <summary>
        /// Id des Benutzers zu welchem die Benachrichtigung gesendet wurde
        /// </summary>
        public int UserId { get; set; }
        /// <summary>
        /// Id des Tickets zu welchen der neue Vermekrt ist
        /// </summary>
        public int TicketId { get; set; }
        /// <summary>
        /// Id des Arbeitsschrittes wo der neue Vermerk vorhanden ist
        /// </summary>
        public int WorkstepId { get; set; }
        /// <summary>
        /// Bezeichnug des Tickets
        /// </summary>
        public string TicketDescription { get; set; }
        /// <summary>
        /// Bezeichnung des Vermerkes
        /// </summary>
        public string LogDescription { get; set; }
        /// <summary>
        /// Mitarbeiter der den Log erstellt hat
        /// </summary>
        public string LogCreater { get; set; }
    }
}
