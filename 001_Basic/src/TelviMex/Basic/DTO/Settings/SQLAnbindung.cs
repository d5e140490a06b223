/*
 * Holds four strings, Verbinden_mit, db_art, db_connstr and MandantFirma1, all null by default,
 * and a MandantID that defaults to 0.
 */
namespace TelviMex.Basic.DTO.Settings
{
    public class SQLAnbindung
    {
        public string Verbinden_mit { get; set; }
        public string db_art { get; set; }
        public string db_connstr { get; set; }
        public int MandantID { get; set; } = 0;
        public string MandantFirma1 { get; set; }
    }
}
