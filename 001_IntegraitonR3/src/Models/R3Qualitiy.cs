/*
 * One posted quality; the tests expect an unknown unit to give an empty NameUnit and UnitKSSSId 0,
 * and a '-' value or empty norm to give 0.
 */
namespace IntegraitonR3.Models
{
    /// <summary>
    /// Показатель качества ЭПП
    /// </summary>
    public class R3Qualitiy
    {
        public int NumberParameter { get; set; }
        public string Iduquality { get; set; }
        public string NameQuality { get; set; }
        public string NameUnit { get; set; }
        public string SampleValue { get; set; }
        public int UnitKSSSId { get; set; }
        public string NormativeValue { get; set; }
        public int CorrespondsNorm { get; set; }
    }
}
