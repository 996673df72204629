/*
 * Passport document that the integration fills and posts; Qualities starts as an empty list, so
 * entries can be appended without a null check, and the first test reads it back from the posted
 * JSON.
 */
using System.Collections.Generic;

namespace IntegraitonR3.Models
{
    /// <summary>
    /// ЭПП Р3
    /// </summary>
    public class R3
    {
        public int Idpcmag { get; set; }
        public int IdPNPMag { get; set; }
        public string KSSS { get; set; }
        public int ProductCode { get; set; }
        public string ProductName { get; set; }
        public string PassportIssueDate { get; set; }
        public string PassportNumber { get; set; }
        public string DocumentType { get; set; }
        public int DocumentMode { get; set; }
        public int SampleCode { get; set; }
        public string Status { get; set; }
        public string FullName { get; set; }
        public List<R3Qualitiy> Qualities { get; set; } = new List<R3Qualitiy>();
    }
}
