namespace TelviMex.Basic.DTO.Scheduling
{
    /// <summary>
    /// An employee or resource of the calendar (table Mitarbeiter).
    /// </summary>
    public class CustomResource
    {
        public int ID { get; set; }
        public string ResourceName { get; set; }
        public int? Color { get; set; }
        public byte[] Image { get; set; }
    }
}
