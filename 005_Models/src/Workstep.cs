using Swashbuckle.AspNetCore.Annotations;
using System.Collections.Generic;
using Models.Address;

namespace Models
{
    /// <summary>
    /// Arbeitsschritt
    /// </summary>
    public class Workstep
    {
        /// <summary>
        /// Builds a workstep whose identity, progress, kinds, target time and calculate flag stay
        /// fixed after creation; only TicketId, ContactPerson, the lists and the name can be set
        /// afterwards.
        /// </summary>
        public Workstep(int id, int toCalculate, int process, Art ticketArt, Art contactArt, ContactPerson contactPerson, int targetTime)
        {
            Id = id;
            // ToCalculate is an int used as a flag for whether the target time is calculated, not
            // a count.
            ToCalculate = toCalculate;
            // Process holds progress as a percentage, so half done is 50.
            Process = process;
            TicketArt = ticketArt;
            ContactArt = contactArt;
            ContactPerson = contactPerson;
            // TargetTime is in seconds, so a target of one and a half hours is stored as 5400.
            TargetTime = targetTime;
        }
        /// <summary>
        /// Identifier des Arbeitsschrittes
        /// </summary>
        [SwaggerSchema("Identifier des Arbeitsschrittes", ReadOnly = true)]
        public int Id { get; }
        /// <summary>
        /// Id des zugehörigen Tickets
        /// </summary>
        [SwaggerSchema("Id des Tickets")]
        public int TicketId { get; set; }
        /// <summary>
        /// Flag ob Sollzeit berechnet werden soll
        /// </summary>
        [SwaggerSchema("Ob Arbeitsschritt berechnet werden soll")]
        public int ToCalculate { get; }
        /// <summary>
        /// Fortschritt des Arbeitsschrittes
        /// </summary>
        [SwaggerSchema("Fortschritt des Tickets in % ")]
        public int Process { get; }
        /// <summary>
        /// Art des Tickets (Kürzel)
        /// </summary>
        [SwaggerSchema("Art des Arbeitsschrittes")]
        public Art TicketArt { get; }
        /// <summary>
        /// Kontaktart (Kürzel)
        /// </summary>
        [SwaggerSchema("Wie Kunde Kontaktiert werden soll")]
        public Art ContactArt { get; }
        /// <summary>
        /// Kontaktperson
        /// </summary>
        [SwaggerSchema("Zugewiesene Kontaktperson aus Adresse")]
        public ContactPerson ContactPerson { get; set; }
        /// <summary>
        /// Sollzeit für diesen Arbeitsschritt
        /// </summary>
        [SwaggerSchema("Sollzeit in Sekunden")]
        public int TargetTime { get; }
        /// <summary>
        /// Zeiten die direkt auf das Ticket laufen ohne das die person ist zugewiesen ist
        /// </summary>
        [SwaggerSchema("Zeiten Die auf das Ticket laufen, die man in der Normalen übersicht nicht sieht wenn man nicht zugeordnet ist")]
        public List<ActiveTicketTime> externalTimes { get; set; }
        /// <summary>
        /// Liste der zugewiesenen Tags zum Arbeitsschritt
        /// </summary>
        [SwaggerSchema("Liste der Tags die dem Arbeitsschritt zugewiesen sind")]
        public List<TicketTag> tags { get; set; }
        /// <summary>
        /// Name des Arbeitsschrittes
        /// </summary>
        [SwaggerSchema("Name des Arbeitsschrittes (nur beim Erstellen eines Arbeitsschrittes benötigt)")]
        public string WorkstepName { get; set; }
    }
}
