using System;
using System.ComponentModel;
using Swashbuckle.AspNetCore.Annotations;

namespace Models
{
    /// <summary>
    /// Klasse für Terminierungen eines Arbeitsschrittes
    /// </summary>
    public class Appointment
    {
        

        /// <summary>
        /// TicketId, WorkstepId and TimeAsIsoString are not set here and must be assigned
        /// separately, or they stay 0 and null.
        /// </summary>
        public Appointment(bool active, DateTime time, int location)
        {
            Active = active;
            Time = time;
            Location = location;
        }

        /// <summary>
        /// Sagt aus ob Termin aktiv ist,
        /// sprich angezeigt, gelb gekennzeichnet in der GUI werden soll
        /// </summary>
        [SwaggerSchema("Sagt ob Termin aktiv ist")]
        public bool Active { get; set; }
        /// <summary>
        /// Datum und Zeit an dem der Termin stattfindet
        /// </summary>
        [SwaggerSchema("Datum und Zeit an dem Termin stattfindet")]
        public DateTime Time { get; set; }
        /// <summary>
        /// Ob außernhalb oder innerhalb
        /// </summary>
        [SwaggerSchema("Ob innerhaus oder außerhaus")]
        public int Location { get; set; }
        /// <summary>
        /// Datum und Zeit des Termins als ISO String gespeicher,
        /// Wichtig bei der Übergabe an die Schnittstelle
        /// </summary>
        [SwaggerSchema("Datum und Zeit des Termines als ISO String", WriteOnly =true)]
        public string TimeAsIsoString { get; set; }
        /// <summary>
        /// Id des Tickets
        /// </summary>
        [SwaggerSchema("Id des Tickets")]
        public int TicketId { get; set; }
        /// <summary>
        /// Id des Arbeitsschrittes
        /// </summary>
        [SwaggerSchema("Id des Arbeitsschrittes")]
        public int WorkstepId { get; set; }
    }
    /// <summary>
    /// Klasse für den Terminkalender
    /// </summary>
    public struct AppointmentItem
    {
        /// <summary>
        /// Id des Arbeitsschrittes
        /// </summary>
        [SwaggerSchema("Id des Arbeitsschrittes")]
        public int WorkstepId { get; set; }
        /// <summary>
        /// Bezeichnung
        /// </summary>
        [SwaggerSchema("Bezeichnung")]
        public string Description { get; set; }
        /// <summary>
        /// Descripiton des Tickets, wo der Termin zugeordnet ist
        /// </summary>
        [SwaggerSchema("Bezeichnung des Tickets")]
        public string TicketDescription { get; set; }
        /// <summary>
        /// Ticketnummer des Tickets, wo der Termin zugeordnet ist
        /// </summary>
        [SwaggerSchema("Ticketnummer des Tickets")]
        public string TicketNumber { get; set; }
        /// <summary>
        /// Id des Tickets, wo der Termin zugeordnet ist
        /// </summary>
        [SwaggerSchema("TicketId des Tickets")]
        public int TicketId { get; set; }
        /// <summary>
        /// Zeit des Termines
        /// </summary>
        [SwaggerSchema("Zeit an dem Termin stattfindet")]
        public DateTime time { get; set; }
        /// <summary>
        /// Ob Termin außerhalb stattfindet
        /// </summary>
        [SwaggerSchema("Ob Termin außerhalb stattfindet")]
        public bool isOutdoor { get; set; }
    }
}
