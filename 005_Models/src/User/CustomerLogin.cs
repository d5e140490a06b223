using Models.Address;

namespace Models.User
{
    /// <summary>
    /// Settings for customer logins: who is assigned, which group and ticket kind are set, and when
    /// mails are sent.
    /// </summary>
    public struct CustomerLogin
    {
        /// <summary>
        /// Legt fest ob es zu einem Ticket ein Account gibt
        /// </summary>
        public bool WithLogin { get; set; }
        /// <summary>
        /// Kürzel der Ticketart aus der Datenbank
        /// </summary>
        public string AllocationType { get; set; }
        /// <summary>
        /// Id's der Personen die zugeordnet werden sollen
        /// </summary>
        public int[] Employees { get; set; }
        /// <summary>
        /// Optionen wenn Kunde eine Nachricht sendet für die Mail an die ausgewählten Empfänger
        /// </summary>
        public CustomerLoginMailSendState SendMail { get; set; }
        /// <summary>
        /// Gruppe die gesetzt werden soll
        /// </summary>
        public int SelectedGroup { get; set; }
        /// <summary>
        /// Art der des Tickets die erstellt werden soll
        /// </summary>
        public int TicketArt { get; set; }
    }
}
