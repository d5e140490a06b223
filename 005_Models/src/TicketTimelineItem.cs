using System;

namespace Models
{
    /// <summary>
    /// Klasse für den globalen Zeitstrahl -> Für Api anwendung
    /// </summary>
    public struct TicketTimelineItem
    {
        /// <summary>
        /// Id
        /// </summary>
        public int Id { get; set; }
        /// <summary>
        /// Ticketid
        /// </summary>
        public int TicketId { get; set; }
        /// <summary>
        /// Arbeitsschrittid
        /// </summary>
        public int WorkstepId { get; set; }
        /// <summary>
        /// Startzeit
        /// </summary>
        public DateTime DateFrom { get; set; }
        /// <summary>
        /// Endzeit
        /// </summary>
        public DateTime DateTo { get; set; }
        /// <summary>
        /// Notiz
        /// </summary>
        public string Note { get; set; }
        /// <summary>
        /// Bezeichnung des Tickets
        /// </summary>
        public string TicketDescription { get; set; }
        /// <summary>
        /// Bezeichnung des Arbeitsschrittes
        /// </summary>
        public string WorkstepDescription { get; set; }
    }
}
