/*
 * Holds two db_art and db_connstr pairs, one plain and one prefixed with dbAdmin_, all null by
 * default.
 */
namespace TelviMex.Basic.DTO.Settings
{
    public class SQL
    {
        public string db_art { get; set; }
        public string db_connstr { get; set; }
        public string dbAdmin_art { get; set; }
        public string dbAdmin_connstr { get; set; }
    }
}
