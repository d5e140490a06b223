/*
 * Holds two switches, ErsteZahl and AnrufenUeberTapi, both off by default.
 */
namespace TelviMex.Basic.DTO.Settings
{
    public class TAPI
    {
        public bool ErsteZahl { get; set; } = false;
        public bool AnrufenUeberTapi { get; set; } = false;
    }
}
