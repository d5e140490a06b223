using Swashbuckle.AspNetCore.Annotations;

namespace Models
{
    /// <summary>
    /// Klasse für die Tätigkeiten
    /// </summary>
    public struct WTask
    {
        /// <summary>
        /// Eindeutige Id wird von der Schnittstelle vergeben
        /// </summary>
        [SwaggerSchema("Id der Tätigkeit", ReadOnly =true)]
        public int ID { get; set; }
        /// <summary>
        /// Name des Todos
        /// </summary>
        [SwaggerSchema("Bezeichnung der Tätigkeit")]
        public string Description { get; set; }
        /// <summary>
        /// Ob der Todo erledigt wurde oder nicht
        /// </summary>
        [SwaggerSchema("Ob Tätigkeit erledigt ist")]
        public bool Checked { get; set; }
        /// <summary>
        /// Reihenfolge des Todos
        /// </summary>
        [SwaggerSchema("Stelle der Sortierung")]
        public int OrderNumber { get; set; }
        /// <summary>
        /// Anzahl der Verläufe, welcher dem Todo zugeordnet wurden
        /// </summary>
        [SwaggerSchema("Anzahl der Einträge der Tätigkeit")]
        public int ContentCount { get; set; }
        /// <summary>
        /// Enthät das Ticket, wo das Todo zugeordnet wurde (bei der Boardabfrage)
        /// </summary>
        [SwaggerSchema("Wird nur angegeben wenn man Tickets über das Board holt")]
        public int TicketID { get; set; }

        /// <summary>
        /// WorkstepId and TicketID are filled together for board queries, so a task can be traced
        /// back to its ticket.
        /// </summary>
        [SwaggerSchema("Arbeitsschritt-Id")]
        public int WorkstepId { get; set; }
    }
}
