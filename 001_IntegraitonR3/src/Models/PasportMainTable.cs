/*
 * One passport table row as the host supplies it: number, parameter code, and Russian description,
 * value and norm text.
 */
namespace IntegraitonR3.Models
{
    /// <summary>
    /// Строка паспорта
    /// </summary>
    public class PasportMainTable
    {
        public int number { get; set; }
        public string PA { get; set; }
        public string DESCRIPTION_RUS { get; set; }
        public string VALUE_RUS { get; set; }
        public string NORM_STO_RUS { get; set; }
    }
}
