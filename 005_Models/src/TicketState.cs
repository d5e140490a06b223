using Swashbuckle.AspNetCore.Annotations;

namespace Models
{
    /// <summary>
    /// Klasse für die Tickstatus
    /// </summary>
    public class TicketState
    {
        /// <summary>
        /// All flags are set here; Closed and Wait are independent of each other and can both be
        /// true.
        /// </summary>
        public TicketState(int id, string description, bool closed, bool wait)
        {
            Id = id;
            Description = description;
            Closed = closed;
            Wait = wait;
        }

        /// <summary>
        /// Eindeutige Identifier 
        /// </summary>
        [SwaggerSchema("id des Status", ReadOnly =true)]
        public int Id { get; set; }
        /// <summary>
        /// Bezeichungn des Status
        /// </summary>
        [SwaggerSchema("Bezeichnung des Status")]
        public string Description { get; set; }
        /// <summary>
        /// Markiert ob dieser Ticketstatus eine Abschlussstatus ist
        /// </summary>
        [SwaggerSchema("Ob das Ticket abgeschlossen ist bei diesem Status")]
        public bool Closed { get; set; }
        /// <summary>
        /// Markiert ob diser Ticketstatus ein Wartezustand ist,
        /// somit wird das Ticket dann nicht gezählt beim Ticketanzähler in der GUI
        /// </summary>
        [SwaggerSchema("Ob das Ticket auf Warten ist bei diesem Status")]
        public bool Wait { get; set; }
    }
}
