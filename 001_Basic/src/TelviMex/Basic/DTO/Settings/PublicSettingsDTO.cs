/*
 * Bundles fourteen settings sections and a default font into one object. Each property starts with
 * its own new instance, so a freshly built object has no null section, and each section begins
 * with the defaults set in its own class. DefaultFont starts with a fixed family name at size 9,
 * the default FontStyle value Regular, and no ColorName.
 */
namespace TelviMex.Basic.DTO.Settings
{
    public class PublicSettingsDTO
    {
        public Allgemein Allgemein { get; set; } = new Allgemein();
        public AnhaengePfad AnhaengePfad { get; set; } = new AnhaengePfad();
        public SQL SQL { get; set; } = new SQL();
        public SQLAnbindung SQLAnbindung { get; set; } = new SQLAnbindung();
        public Anbindung Anbindung { get; set; } = new Anbindung();
        public Anmeldung Anmeldung { get; set; } = new Anmeldung();
        public TAPI TAPI { get; set; } = new TAPI();
        public Einstellungen Einstellungen { get; set; } = new Einstellungen();
        public Webservice Webservice { get; set; } = new Webservice();
        public Berechnen Berechnen { get; set; } = new Berechnen();
        public Erinnerung Erinnerung { get; set; } = new Erinnerung();
        public Reaktionszeit Reaktionszeit { get; set; } = new Reaktionszeit();
        public OpenAI OpenAI { get; set; } = new OpenAI();
        public TicketappSettings TicketappSettings { get; set; } = new TicketappSettings();
        public SerializableFont DefaultFont { get; set; } = new SerializableFont() { FamilyName="Verdana", Size=9};
    }
}
