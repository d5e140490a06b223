/*
 * Standard_Kontaktart and Mandant default to 0 and Mastermandant to false. my_email and
 * RegexMailSuche start as null.
 */
namespace TelviMex.Basic.DTO.Settings
{
    public class Einstellungen
    {
        public int Standard_Kontaktart { get; set; } = 0;
        public int Mandant { get; set; } = 0;
        public string my_email { get; set; }
        public bool Mastermandant { get; set; } = false;
        public string RegexMailSuche { get; set; }
    }
}
