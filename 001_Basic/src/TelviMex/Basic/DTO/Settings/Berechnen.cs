/*
 * Groups the Berechnen values as auto-properties with defaults. Art starts at 4 and Umstellen and
 * Hinterlegen at true, while the other flags start at false. IntervallAnwendenAuf starts as "Tag",
 * GuthabenArtikel_ID as 0 and GuthabenArtikel_Bezeichnung as "leer". FormularDrucken and
 * FormularDrucken_Formular have no initializer and start as null.
 */
namespace TelviMex.Basic.DTO.Settings
{
    public class Berechnen
    {
        public int Art { get; set; } = 4;
        public bool Umstellen { get; set; } = true;
        public bool Hinterlegen { get; set; } = true;
        public bool Zu_berechnen { get; set; } = false;
        public bool Nicht_berechnen { get; set; } = false;
        public bool bereits_berechnet { get; set; } = false;
        public string IntervallAnwendenAuf { get; set; } = "Tag";
        public int GuthabenArtikel_ID { get; set; } = 0;
        public string GuthabenArtikel_Bezeichnung { get; set; } = "leer";
        public bool PreiseVonManager { get; set; } = false;
        public string FormularDrucken { get; set; }
        public string FormularDrucken_Formular { get; set; }
        public bool Postentext_leer { get; set; } = false;
        public bool PostentextAusArtikel { get; set; } = false;
    }
}
