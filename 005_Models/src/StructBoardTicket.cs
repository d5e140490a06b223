using Swashbuckle.AspNetCore.Annotations;
using System;
using System.Collections.Generic;

namespace Models
{
    /// <summary>
    /// Ein zuwesiener Mitarbeiter für die Boardansicht
    /// </summary>
    public class BoardEmployee : Super.Person
    {
        /// <summary>
        /// Adds the ticket id to a person so that employees can be grouped by ticket in the board
        /// view.
        /// </summary>
        public BoardEmployee(int id, string firstName, string lastName, int ticketId) : base(id, firstName, lastName)
        {
            TicketId = ticketId;
        }

        /// <summary>
        /// Id des Tickets, wo er zugeordnet ist
        /// </summary>
        public int TicketId { get; set; }
    }
    /// <summary>
    /// Klasse für das Boardmodul, enthält zusätzliche Informationen wie Anzahl an Anhängen
    /// </summary>
    public class BoardTicket : TicketBase
    {
        /// <summary>
        /// The last update time is passed on to the base class; Tasks and tags are left null and
        /// must be filled separately.
        /// </summary>
        public BoardTicket(int id, int state, bool isClosed, string number, DateTime date, string description, string searchText, DateTime lastUpdate, int Sort, int fileCount, List<Super.Person> employees, string priority)
            : base(id, state, isClosed, number, date, description, searchText, lastUpdate, priority)
        {
            Employees = employees;
            FileCount = fileCount;
            // The parameter is written Sort with a capital letter, the same as the property, so
            // this. is needed to reach the property.
            this.Sort = Sort;
        }
        /// <summary>
        /// Sortierung des Tickets -> Ermittelt an welcher Stelle in der Tasklist
        /// die Karte hingezogen wurde
        /// </summary>
        [SwaggerSchema("Sortierung des Tickets")]
        public int Sort { get; set; }

        /// <summary>
        /// Die Todos von den Arbeitsschritten welche nicht erledigt sind
        /// </summary>
        [SwaggerSchema("Todos von allen Arbeitsschritten")]
        public List<WTask> Tasks { get; set; }
        /// <summary>
        /// Anzahl der Dateien die in allen Schritten vorhanden sind
        /// </summary>
        [SwaggerSchema("Anzahl der Dateien in diesem Ticket")]
        public int FileCount { get; set; }

        /// <summary>
        /// Die zugewiesenen Mitarbeiter in allen Arbeitsschritten
        /// </summary>

        [SwaggerSchema("Zugeordenete Mitarbeiter in allen ARbeitsschritten")]
        public List<Super.Person> Employees { get; set; }
        
        /// <summary>
        /// Die zugewiesenen TagsIds der Tickets
        /// </summary>

        [SwaggerSchema("Liste der Ids der zugeordneten Tags")]
        public List<int> tags { get; set; }

    }
    /// <summary>
    /// Ticketboard Struct, welche die Tickets nach dem Status sortiert zurückgibt
    /// </summary>
    public struct TicketBoard
    {
        /// <summary>
        /// Id des Ticketstatus
        /// </summary>
        [SwaggerSchema("Id des Status")]
        public int Id { get; set; }
        /// <summary>
        /// Bezeichnung des Ticketstatus
        /// </summary>
        [SwaggerSchema("Bezeichnung des Status")]
        public string Label { get; set; }
        /// <summary>
        /// Liste der Tickets, deren Ticketstatus hier anwendbar ist
        /// </summary>
        [SwaggerSchema("Tickets die dem Status zugeordnet sind")]
        public List<BoardTicket> Tickets { get; set; }
        /// <summary>
        /// Die Anzahl der Tickets, die in diesem Ticketstatus liegen
        /// </summary>
        [SwaggerSchema("Anzahl der Tickets die dem Status zugeordnet sind")]
        public int TicketCount { get; set; }
    }

    /// <summary>
    /// A tag that can be attached to board tickets, which reference it through BoardTicket.tags;
    /// Color holds a hex colour code.
    /// </summary>
    public struct TicketTag{
        /// <summary>
        /// Id des Tags
        /// </summary>
        [SwaggerSchema("Id des Tags")]
        public int Id { get; set; }
        /// <summary>
        /// Bezeichnung des Tags
        /// </summary>
        [SwaggerSchema("Bezeichnung des Tags")]
        public string Description { get; set; }
        /// <summary>
        /// Farbcode des Tags
        /// </summary>
        [SwaggerSchema("Hexadezimaler Farbcode")]
        public string Color { get; set; }
    }
}
