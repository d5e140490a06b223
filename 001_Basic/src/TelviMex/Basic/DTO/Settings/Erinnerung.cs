/*
 * Stores an Aktiviert switch, off by default, and four integers defaulting to 120, 72, 4 and 168.
 */
namespace TelviMex.Basic.DTO.Settings
{
    public class Erinnerung
    {
        public bool Aktiviert { get; set; } = false;
        public int Niedrig { get; set; } = 120;
        public int Mittel { get; set; } = 72;
        public int Hoch { get; set; } = 4;
        public int Warte { get; set; } = 168;
    }
}
