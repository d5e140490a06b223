using System;
using Swashbuckle.AspNetCore.Annotations;

namespace Models
{
    /// <summary>
    /// Request body that carries a single hash value identifying the company.
    /// </summary>
    public struct CompanyIdentifier
    {
        /// <summary>
        /// Hashwert des Lizenzschlüssels
        /// </summary>
        [SwaggerSchema("Hashwert des Lizenzschlüssels")]
        public string companyIdentifier { get; set; }
    }

    /// <summary>
    ///Basis Klasse für Requests mit denen ein bestimmtes Ticket geupdatet werden soll in der Datenbank -> Enthält nur die Ticket iD
    /// </summary>
    public class TicketSaveRequest
    {
        /// <summary>
        /// Identifier des Tickets
        /// </summary>
        [SwaggerSchema("Identifier des Tickets", WriteOnly =true)]
        public int ticketId { get; set; }
    }
    /// <summary>
    /// Basis Klasse für Requests mit denen ein bestimmter Arbeitsschritt geupdatet werden soll in der Datenbank -> Enthält nur die Arbeitsschritt iD
    /// </summary>
    public class WorkstepSaveRequest : TicketSaveRequest
    {
        /// <summary>
        /// Identifier des Arbeitsschrittes
        /// </summary>
        [SwaggerSchema("Identifier des Arbeitsschrittes", WriteOnly =true)]
        public int workstepId { get; set; }
    }
    /// <summary>
    /// Klasse für die aktiven Zeiten der Mitarbeiter
    /// </summary>
    public struct ActiveTicketTime
    {
        /// <summary>
        /// Identifier
        /// </summary>
        [SwaggerSchema("Identifier")]
        public int id { get; set; }
        /// <summary>
        /// Zeit seit wann sie läuft
        /// </summary>
        [SwaggerSchema("Zeit seit wann sie läuft")]
        public DateTime timeFrom { get; set; }
        /// <summary>
        /// Id des Tickets
        /// </summary>
        [SwaggerSchema("Id des Tickets")]
        public int ticketId { get; set; }
        /// <summary>
        /// Id des Arbeitsschrittes
        /// </summary>
        [SwaggerSchema("Id des Arbeitsschrittes")]
        public int workstepId { get; set; }
        /// <summary>
        /// Bezeichnung des Tickets
        /// </summary>
        [SwaggerSchema("Bezeichnung des Tickets")]
        public string ticketName { get; set; }
        /// <summary>
        /// Id der Tätigkeit wenn die Zeit darauf läuft
        /// </summary>
        [SwaggerSchema("Id der Tätigkeit wenn die Zeit darauf läuft")]
        public int taskId { get; set; }
        /// <summary>
        /// bezeichnung der Tätigkeit
        /// </summary>
        [SwaggerSchema("bezeichnung der Tätigkeit")]
        public string taskDescription { get; set; }
        /// <summary>
        /// Id des Mitarbeiters auf der die Zeit gestartet hat
        /// </summary>
        [SwaggerSchema("Id des Mitarbeiters auf der die Zeit gestartet hat")]
        public int employeeId { get; set; }
    }
}
