using Swashbuckle.AspNetCore.Annotations;
using System;

namespace Models
{
    /// <summary>
    /// Klasse für eine Zeiterfassung
    /// </summary>
    public class TicketTime
    {
        /// <summary>
        /// Parameterless constructor so a serializer can create the object; EmployeeName and
        /// EmployeeId are get-only and stay null and 0 here.
        /// </summary>
        public TicketTime()
        {
        }

        /// <summary>
        /// This is the only constructor that sets EmployeeName and EmployeeId, because they have no
        /// setters.
        /// </summary>
        public TicketTime(int id, DateTime timeFrom, DateTime timeTo, string note, string employeeName, int taskId, int employeeId)
        {
            Id = id;
            TimeFrom = timeFrom;
            TimeTo = timeTo;
            Note = note;
            EmployeeName = employeeName;
            TaskId = taskId;
            EmployeeId = employeeId;
        }

        /// <summary>
        /// Für eine aktive Zeit
        /// </summary>
        public TicketTime(int id, DateTime timeFrom, int ticketId, int workstepId)
        {
            // For a running time, TimeTo stays DateTime.MinValue and the employee fields stay
            // empty.
            Id = id;
            TimeFrom = timeFrom;
            TicketId = ticketId;
            WorkstepId = workstepId;
        }

        /// <summary>
        /// Id der Zeit
        /// </summary>
        [SwaggerSchema("Identifier der Zeit", ReadOnly = true)]
        public int Id { get; set; }
        /// <summary>
        /// Beginn der Zeiterfassung
        /// </summary>
        [SwaggerSchema("Starrtzeit")]
        public DateTime TimeFrom { get; set; }
        /// <summary>
        /// Beginn der Zeiterfassung als ISO String
        /// </summary>
        [SwaggerSchema("Startzeit als ISO String", WriteOnly =true)]
        public DateTime TimeFromAsISOString { get; set; }
        /// <summary>
        /// Ende der Zeiterfassung
        /// </summary>
        [SwaggerSchema("Endzeit")]
        public DateTime TimeTo { get; set; }
        /// <summary>
        /// Ende der Zeiterfassung als ISO String
        /// </summary>
        [SwaggerSchema("Endzeit als ISO String", WriteOnly = true)]
        public DateTime TimeToAsISOString { get; set; }
        /// <summary>
        /// Notiz der Zeiterfassung
        /// </summary>
        [SwaggerSchema("Der Zeit hinterlegte Notiz")]
        public string Note { get; set; }
        /// <summary>
        /// Name des Mitarbeiter, der den Eintrag vorgenommen hat
        /// </summary>
        [SwaggerSchema("Name des Mitarbeiters der diese Zeit erstellt hat")]
        public string EmployeeName { get; }
        /// <summary>
        /// Get-only like EmployeeName, so it is read back from the API but not taken from a
        /// request.
        /// </summary>
        [SwaggerSchema("ID des Mitarbeiters der diese Zeit erstellt hat")]
        public int EmployeeId { get; }
        
        /// <summary>
        /// Ticket Id wenn es im api verwendet wird
        /// Wichtig bei einem Neueintrag, da die Zeit sonst keinem Ticket zugeordnet ist
        /// </summary>
        [SwaggerSchema("Id des Tickets von der Zeit")]
        public int TicketId { get; set; }
        /// <summary>
        /// Arbeitsschritt Id wenn es im api verwendet wird
        /// Wichtig bei einem Neueintrag, da die Zeit sonst keinem Arbeitsschritt zugeordnet ist
        /// </summary>
        [SwaggerSchema("Id des Arbeitsschrittes dieser Zeit")]
        public int WorkstepId { get; set; }

        /// <summary>
        /// Wichtig beim Update aus Manager, somit wird überprüft ob die Zeit schon vorhanden ist
        /// </summary>
        [SwaggerSchema("Ob Zeit ein neuer Eintrag ist oder ein Update einer alten Zeit")]
        public bool isNewTime { get; set; }
        /// <summary>
        /// Wird nur abgefragt wenn die Zeit aus der getActiveTicketTimes itm Workpiece aufgerufen wird
        /// Somit erhält man aus der Api den Namen des Tickets, wo die Zeit aktiv ist
        /// </summary>
        [SwaggerSchema("Bezeichnung des Tickets")]
        public string ticketName {  get; set; }
        /// <summary>
        /// Id der Tätigkeit
        /// </summary>
        [SwaggerSchema("Tätigkeit Id wenn dieser zugeordnet ist")]
        public int TaskId { get; set; }
    }

   
}
