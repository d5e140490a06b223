/*
 * Holds a Pfad and a Parameter string, both null until set.
 */
namespace TelviMex.Basic.DTO.Settings
{
    public class Anbindung
    {
        public string Pfad { get; set; }
        public string Parameter { get; set; }
    }
}
