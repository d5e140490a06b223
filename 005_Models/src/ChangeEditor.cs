using Swashbuckle.AspNetCore.Annotations;

namespace Models
{
    /// <summary>
    /// Request body that adds or removes one employee or group on a work step; all values except
    /// IsObserver are fixed in the constructor.
    /// </summary>
    public class ChangeEditor
    {

        /// <summary>
        /// IsEmployee decides whether id is read as an employee id or as a group id, so the same
        /// number can point to different records.
        /// </summary>
        public ChangeEditor(int id, bool isAdd, bool isEmployee, int workstepId, int ticketId)
        {
            Id = id;
            IsAdd = isAdd;
            IsEmployee = isEmployee;
            WorkstepId = workstepId;
            TicketId = ticketId;
        }

        /// <summary>
        /// Identifier der Gruppe oder Mitarbeiter
        /// </summary>
        [SwaggerSchema("Identifier der Gruppe oder Mitarbeiter")]
        public int Id { get; }
        /// <summary>
        /// Ob hinzugefügt werden soll oder entfernt
        /// </summary>
        [SwaggerSchema("Ob hinzugefügt werden soll oder entfernt")]
        public bool IsAdd { get; }
        /// <summary>
        /// Ob Mitarbeiter oder Gruppe
        /// </summary>
        [SwaggerSchema("Ob Mitarbeiter oder Gruppe")]
        public bool IsEmployee { get; }
        /// <summary>
        /// Id des Arbeitsschrittes
        /// </summary>
        [SwaggerSchema("Id des Arbeitsschrittes")]
        public int WorkstepId { get; }
        /// <summary>
        /// Id des Tickets
        /// </summary>
        [SwaggerSchema("Id des Tickets")]
        public int TicketId { get;}


        /// <summary>
        /// Ob der Mitarbeiter nur Beobachter sein soll
        /// </summary>
        [SwaggerSchema("Ob der Mitarbeiter nur Beobachter sein soll")]
        public bool IsObserver { get; set; }
    }
}
