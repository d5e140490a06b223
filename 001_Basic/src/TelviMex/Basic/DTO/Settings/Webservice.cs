/*
 * Holds the PfadIntern and PfadExtern strings and an Aktiviert switch that defaults to false.
 */
namespace TelviMex.Basic.DTO.Settings
{
    public class Webservice
    {
        public string PfadIntern { get; set; }
        public string PfadExtern { get; set; }
        public bool Aktiviert { get; set; } = false;
    }
    
}
