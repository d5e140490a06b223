/*
 * Holds an active switch, off by default, and url, username and password strings, which are null
 * until set.
 */
namespace TelviMex.Basic.DTO.Settings
{
    public class TicketappSettings
    {
        public bool active { get; set; } = false;
        public string url { get; set; }
        public string username { get; set; }
        public string password { get; set; }
    }
}
