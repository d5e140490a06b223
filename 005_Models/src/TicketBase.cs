using System;
using Swashbuckle.AspNetCore.Annotations;

namespace Models
{
    /// <summary>
    /// Shared fields of a ticket; State, IsClosed, Priority and IsObserver are get-only and can be
    /// set only through the constructor.
    /// </summary>
    public class TicketBase
    {
       
        /// <summary>
        /// IsObserver defaults to false, so callers that leave it out treat the user as a full
        /// participant.
        /// </summary>
        public TicketBase(int id, int state, bool isClosed, string number, DateTime date, string description, string searchText, DateTime lastUpdate,string priority, bool IsObserver =false)
        {
            Id = id;
            State = state;
            IsClosed = isClosed;
            Number = number;
            Date = date;
            Description = description;
            AddressSearchText = searchText;
            LastUpdate = lastUpdate;
            // Priority is stored as text even though its value range is 1 to 4.
            Priority = priority;
            this.IsObserver = IsObserver;
        }

        /// <summary>
        /// Eindeutige Tickedid
        /// </summary>
        [SwaggerSchema("Identifier des Tickets", ReadOnly = true)]
        public int Id { get; set; }
        /// <summary>
        /// Status des Tickets
        /// Pflichtfeld
        /// Wird von der Kategorientabelle "Ticketstate" ? bereitgestellt
        /// </summary>
        [SwaggerSchema("Status des Tickets")]
        public int State { get; }
        /// <summary>
        /// Schließt das ticket
        /// </summary>
        [SwaggerSchema("Ob Ticket abgeschlossen ist")]
        public bool IsClosed { get; }
        /// <summary>
        /// Ticketnummer
        /// </summary>
        [SwaggerSchema("Ticketnummer")]
        public string Number { get; set; }
        /// <summary>
        /// Erstellungsdatum des Tickets
        /// </summary>
        [SwaggerSchema("Erstellungsdatum des Tickets")]
        public DateTime Date { get; set; }
        /// <summary>
        /// Bezeichnung des Tickets
        /// </summary>
        [SwaggerSchema("Bezeichnung des Tickets")]
        public string Description { get; set; }
        /// <summary>
        /// Bezeichnung des ausgewählten Ansprechpartner des zugewiesenen Arbeitsschrittes
        /// </summary>
        [SwaggerSchema("Bezeichnung der zugewiesenen Adresse")]
        public string AddressSearchText { get; set; }
        /// <summary>
        /// Der Zeitpunkt wann der Arbeitsschritt das letzte mal geupdatet wurde
        /// </summary>
        [SwaggerSchema("Zeitpunkt wann das Ticket das letzte mal geupdatet wurde")]
        public DateTime LastUpdate { get; set; }
        /// <summary>
        /// Art des Ticket
        /// </summary>
        [SwaggerSchema("Art-ID des Ticket")]
        public int Art { get; set; }
        /// <summary>
        /// Priorität des Tickets von 1 - 4
        /// 1 - unwichtig
        /// 2 - normal
        /// 3 - wichtig
        /// 4 - sehr wichtig
        /// </summary>
        [SwaggerSchema("Priorität des Tickets")]
        public string Priority { get; }

        /// <summary>
        /// Gibt an ob der Mitarbeiter bei einem der Arbeitsschritten ein Beobachter ist
        /// </summary>
        [SwaggerSchema("Sagt aus ob der Benutzer nur Beobachter ist")]
        public bool IsObserver { get; }
    }
}
