/*
 * Reads a legacy INI file into a PublicSettings object. The constructor loads the file into an
 * IConfiguration once, and LoadSettingsFromIniV2 then copies each known Section:Key pair into the
 * matching settings group, decrypting the connection strings along the way. Reads go through
 * GetValue<T>, so a key absent from the file yields the type's default (false, 0 or null) rather
 * than an error, while a present value that cannot be converted to the target type throws. Each
 * call to LoadSettingsFromIniV2 builds a new object from the configuration loaded at construction.
 */
using Microsoft.Extensions.Configuration;
using TelviMex.Basic.DTO.Settings;

namespace TelviMex.Basic.Helper
{
    /// <summary>
    /// Holds no state besides the loaded configuration, so one instance can serve repeated loads of
    /// the same file contents.
    /// </summary>
    public class OldSettingsHelper
    {
        /// <summary>
        /// Holds the parsed INI content, addressed as "Section:Key". Configuration keys are matched
        /// without regard to case, so the lowercase "berechnen" lookups do not depend on how the
        /// section is capitalised in the file.
        /// </summary>
        private readonly IConfiguration _configuration;

        public OldSettingsHelper(string iniFilePath)
        {
            // AddIniFile with only a path treats the file as required, so a missing file makes
            // Build throw here in the constructor rather than later when settings are read.
            _configuration = new ConfigurationBuilder()
                .AddIniFile(iniFilePath)
                .Build();
        }

        /// <summary>
        /// Fills one settings group per INI section, each read only from its own section, so the
        /// order of the blocks does not matter. Some section names differ from the property they
        /// fill: Anhaenge_pfad goes to AnhaengePfad and SQL_Anbindung to SQLAnbindung. For example,
        /// a file with [Allgemein] TCP_Port=4711 gives Allgemein.TCP_Port 4711, and without that
        /// line TCP_Port is 0.
        /// </summary>
        public PublicSettings LoadSettingsFromIniV2()
        {
            // Every group below is assigned a newly built object, so whatever a group held after
            // construction of PublicSettings is replaced by values from the file.
            PublicSettings settings = new PublicSettings();
            // One decryption helper is reused for the three encrypted connection strings in SQL
            // and SQL_Anbindung, and each call passes the same fixed second argument. The other
            // string values, including the non-connection entries in those sections, are taken
            // from the file as written.
            var aesHelper = new AESOldHelper();

            // Allgemein
            settings.Allgemein = new TelviMex.Basic.DTO.Settings.Allgemein
            {
                Debug = _configuration.GetValue<bool>("Allgemein:Debug"),
                SQL_Editor = _configuration.GetValue<bool>("Allgemein:SQL_Editor"),
                TCP_Port = _configuration.GetValue<int>("Allgemein:TCP_Port"),
                NotizEcht = _configuration.GetValue<string>("Allgemein:NotizEcht"),
                X6 = _configuration.GetValue<bool>("Allgemein:X6"),
                Provision = _configuration.GetValue<bool>("Allgemein:Provision"),
                Autoresponse = _configuration.GetValue<int>("Allgemein:Autoresponse"),
                AutoresponseVorlage = _configuration.GetValue<int>("Allgemein:AutoresponseVorlage"),
                EmailsSenden = _configuration.GetValue<string>("Allgemein:EmailsSenden"),
                WarnungTicketAnzeigen = _configuration.GetValue<bool>("Allgemein:WarnungTicketAnzeigen"),
                ToDoAusblenden = _configuration.GetValue<bool>("Allgemein:ToDoAusblenden"),
                WavAnzeigen = _configuration.GetValue<bool>("Allgemein:WavAnzeigen"),
                TicketNr = _configuration.GetValue<string>("Allgemein:TicketNr"),
                EmailsAbrufen = _configuration.GetValue<bool>("Allgemein:EmailsAbrufen"),
                TicketsRotFärben = _configuration.GetValue<bool>("Allgemein:TicketsRotFärben"),
                AutoresponseMitarbeiter = _configuration.GetValue<bool>("Allgemein:AutoresponseMitarbeiter"),
                EmailsLokalAbrufen = _configuration.GetValue<bool>("Allgemein:EmailsLokalAbrufen")
            };

            // AnhaengePfad
            settings.AnhaengePfad = new TelviMex.Basic.DTO.Settings.AnhaengePfad
            {
                Pfad = _configuration.GetValue<string>("Anhaenge_pfad:Pfad")
            };

            // SQL
            settings.SQL = new TelviMex.Basic.DTO.Settings.SQL
            {
                db_art = _configuration.GetValue<string>("SQL:db_art"),
                db_connstr = aesHelper.Entschluesseln(_configuration.GetValue<string>("SQL:db_connstr"), "SALT_PLACEHOLDER"),
                dbAdmin_art = _configuration.GetValue<string>("SQL:dbAdmin_art"),
                dbAdmin_connstr = aesHelper.Entschluesseln(_configuration.GetValue<string>("SQL:dbAdmin_connstr"), "SALT_PLACEHOLDER")
            };

            // SQLAnbindung
            settings.SQLAnbindung = new TelviMex.Basic.DTO.Settings.SQLAnbindung
            {
                Verbinden_mit = _configuration.GetValue<string>("SQL_Anbindung:Verbinden_mit"),
                db_art = _configuration.GetValue<string>("SQL_Anbindung:db_art"),
                db_connstr = aesHelper.Entschluesseln(_configuration.GetValue<string>("SQL_Anbindung:db_connstr"), "SALT_PLACEHOLDER"),
                MandantID = _configuration.GetValue<int>("SQL_Anbindung:MandantID"),
                MandantFirma1 = _configuration.GetValue<string>("SQL_Anbindung:MandantFirma1"),
            };

            // Anbindung
            settings.Anbindung = new TelviMex.Basic.DTO.Settings.Anbindung
            {
                Pfad = _configuration.GetValue<string>("Anbindung:Pfad"),
                Parameter = _configuration.GetValue<string>("Anbindung:Parameter")
            };

            // Anmeldung
            settings.Anmeldung = new TelviMex.Basic.DTO.Settings.Anmeldung
            {
                Rechteverwaltung = _configuration.GetValue<bool>("Anmeldung:Rechteverwaltung"),
                Windowsanmeldung = _configuration.GetValue<bool>("Anmeldung:Windowsanmeldung")
            };

            // TAPI
            settings.TAPI = new TelviMex.Basic.DTO.Settings.TAPI
            {
                ErsteZahl = _configuration.GetValue<bool>("TAPI:ErsteZahl"),
                AnrufenUeberTapi = _configuration.GetValue<bool>("TAPI:AnrufenUeberTapi")
            };

            // Einstellungen
            settings.Einstellungen = new TelviMex.Basic.DTO.Settings.Einstellungen
            {
                Standard_Kontaktart = _configuration.GetValue<int>("Einstellungen:Standard_Kontaktart"),
                Mandant = _configuration.GetValue<int>("Einstellungen:Mandant"),
                my_email = _configuration.GetValue<string>("Einstellungen:my_email"),
                Mastermandant = _configuration.GetValue<bool>("Einstellungen:Mastermandant"),
                RegexMailSuche = _configuration.GetValue<string>("Einstellungen:RegexMailSuche")
            };

            // Webservice
            settings.Webservice = new TelviMex.Basic.DTO.Settings.Webservice
            {
                PfadIntern = _configuration.GetValue<string>("Webservice:PfadIntern"),
                PfadExtern = _configuration.GetValue<string>("Webservice:PfadExtern"),
                Aktiviert = _configuration.GetValue<bool>("Webservice:Aktiviert")
            };

            // Berechnen
            settings.Berechnen = new TelviMex.Basic.DTO.Settings.Berechnen
            {
                IntervallAnwendenAuf = _configuration.GetValue<string>("berechnen:IntervallAnwendenAuf"),
                Zu_berechnen = _configuration.GetValue<bool>("berechnen:Zu_berechnen"),
                Nicht_berechnen = _configuration.GetValue<bool>("berechnen:Nicht_berechnen"),
                bereits_berechnet = _configuration.GetValue<bool>("berechnen:bereits_berechnet"),
                Umstellen = _configuration.GetValue<bool>("berechnen:Umstellen"),
                Hinterlegen = _configuration.GetValue<bool>("berechnen:Hinterlegen"),
                GuthabenArtikel_ID = _configuration.GetValue<int>("berechnen:GuthabenArtikel_ID"),
                GuthabenArtikel_Bezeichnung = _configuration.GetValue<string>("berechnen:GuthabenArtikel_Bezeichnung"),
                Art = _configuration.GetValue<int>("berechnen:Art"),
                PreiseVonManager = _configuration.GetValue<bool>("berechnen:PreiseVonManager"),
                FormularDrucken = _configuration.GetValue<string>("berechnen:FormularDrucken"),
                FormularDrucken_Formular = _configuration.GetValue<string>("berechnen:FormularDrucken_Formular"),
                Postentext_leer = _configuration.GetValue<bool>("berechnen:Postentext_leer"),
                PostentextAusArtikel = _configuration.GetValue<bool>("berechnen:PostentextAusArtikel")
            };

            // Erinnerung
            settings.Erinnerung = new TelviMex.Basic.DTO.Settings.Erinnerung
            {
                Aktiviert = _configuration.GetValue<bool>("Erinnerung:Aktiviert"),
                Niedrig = _configuration.GetValue<int>("Erinnerung:Niedrig"),
                Mittel = _configuration.GetValue<int>("Erinnerung:Mittel"),
                Hoch = _configuration.GetValue<int>("Erinnerung:Hoch"),
                Warte = _configuration.GetValue<int>("Erinnerung:Warte")
            };

            // Reaktionszeit
            settings.Reaktionszeit = new TelviMex.Basic.DTO.Settings.Reaktionszeit
            {
                Niedrig = _configuration.GetValue<int>("Reaktionszeit:Niedrig"),
                Mittel = _configuration.GetValue<int>("Reaktionszeit:Mittel"),
                Hoch = _configuration.GetValue<int>("Reaktionszeit:Hoch"),
                RotFaerben = _configuration.GetValue<bool>("Reaktionszeit:RotFaerben"),
            };

            // Groups whose section is missing from the file are still created with every property
            // at its default, so each group assigned above is non-null in the returned object.
            return settings;
        }


    }
}
