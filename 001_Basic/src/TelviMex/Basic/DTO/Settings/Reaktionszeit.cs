/*
 * Holds three integers defaulting to 120, 72 and 4, plus RotFaerben, which defaults to true.
 */
namespace TelviMex.Basic.DTO.Settings
{
    public class Reaktionszeit
    {
        public int Niedrig { get; set; } = 120;
        public int Mittel { get; set; } = 72;
        public int Hoch { get; set; } = 4;
        public bool RotFaerben { get; set; } = true;
    }
}
