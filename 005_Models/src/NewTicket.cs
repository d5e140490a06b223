using Swashbuckle.AspNetCore.Annotations;

namespace Models
{
    /// <summary>
    /// Klasse für ein Neueintrag eines Tickets
    /// </summary>
    public class NewTicket
    {
        /// <summary>
        /// ToCalculate, Status, CustomerDescription and Priority are not set here, so they stay 0
        /// or null unless they are assigned.
        /// </summary>
        public NewTicket(int art, int address, string description)
        {
            Art = art;
            Address = address;
            Description = description;
        }

        /// <summary>
        /// Id der Ticketart
        /// </summary>
        [SwaggerSchema("Id der Ticketart")]
        public int Art { get; set; }
        /// <summary>
        /// Ausgewählte Addresse (aus Ticketsystem)
        /// </summary>
        [SwaggerSchema("Id der ausgewählten Adresse")]
        public int Address { get; set; }
        /// <summary>
        /// Bezeichnung des Tickets
        /// </summary>
        [SwaggerSchema("Bezeichnung des Tickets")]
        public string Description { get; set; }
        /// <summary>
        /// Standartwert --> Soll berechnet werden?  0 -false, 1  - true
        /// </summary>
        [SwaggerSchema("Ob das Ticket berechnet werden soll")]
        public int ToCalculate { get; set; }
        /// <summary>
        /// Beinhaltet den Text der in der Adressauswahl beim normalen User steht
        /// </summary>
        [SwaggerSchema("Beschreibung des Tickets bei eines Kunden")]
        public string CustomerDescription { get; set; }
        /// <summary>
        /// Standartwert des Tickestatus
        /// </summary>
        [SwaggerSchema("Status des Tickets")]
        public int Status { get; set; }

        /// <summary>
        /// Priority is sent as text, in the same way as TicketBase.Priority.
        /// </summary>
        [SwaggerSchema("Priorität des Tickets")]
        public string Priority { get; set; }
    }
}
