/*
 * Holds a single Pfad string, null until set, with no logic.
 */
namespace TelviMex.Basic.DTO.Settings
{
    public class AnhaengePfad
    {
        public string Pfad { get; set; }
    }
}
