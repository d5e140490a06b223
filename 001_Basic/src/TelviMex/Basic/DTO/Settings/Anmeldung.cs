/*
 * Holds two switches, Rechteverwaltung and Windowsanmeldung, both defaulting to true.
 */
namespace TelviMex.Basic.DTO.Settings
{
    public class Anmeldung
    {
        public bool Rechteverwaltung { get; set; } = true;
        public bool Windowsanmeldung { get; set; } = true;
    }
}
