/*
 * Carries general switches and values as a flat set of auto-properties with no logic. The flags
 * default to false and the two Autoresponse integers to 0. TCP_Port and NotizEcht have no
 * initializer, so they start as 0 and null. EmailsSenden and TicketNr start with fixed strings
 * rather than null.
 */
namespace TelviMex.Basic.DTO.Settings
{
    public class Allgemein
    {
        public bool Debug { get; set; } = false;
        public bool SQL_Editor { get; set; } = false;
        public int TCP_Port { get; set; }
        public string NotizEcht { get; set; }
        public bool X6 { get; set; } = false;
        public bool Provision { get; set; } = false ;
        public int Autoresponse { get; set; } = 0 ;
        public int AutoresponseVorlage { get; set; } = 0;
        public bool WarnungTicketAnzeigen { get; set; } = false;
        public bool ToDoAusblenden { get; set; } = false;
        public bool WavAnzeigen { get; set; } = false;
        public string EmailsSenden { get; set; } = "Outlook";
        public bool EmailsAbrufen { get; set; } = false;
        public bool EmailsLokalAbrufen { get; set; } = false;
        public string TicketNr { get; set; } = "{Nummer}";
        public bool TicketsRotFärben { get; set; } = false;
        public bool AutoresponseMitarbeiter { get; set; } = false;
        public bool ParlamentMOD { get; set; } = false ;
    }
}
