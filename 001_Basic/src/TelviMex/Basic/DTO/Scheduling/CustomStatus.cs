namespace TelviMex.Basic.DTO.Scheduling
{
    /// <summary>
    /// A ticket state (table ticket_status) offered in the calendar.
    /// </summary>
    public class CustomStatus
    {
        public int Id { get; set; }
        public string Name { get; set; }
    }
}
