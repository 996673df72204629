// Stands in for DralaRia.Model (the LIMS sample with its info cards and fields, BaseTypes) and DralaRia.Common.Enums.NullableBool.
using System.Collections.Generic;
using DralaRia.Model.BaseTypes;

namespace DralaRia.Model
{
    public interface ISample
    {
        decimal? Id { get; }
        List<InfoCard> InfoCards { get; }
    }

    public class Sample : ISample
    {
        public decimal? Id { get; set; }
        public List<InfoCard> InfoCards { get; } = new List<InfoCard>();
    }
}

namespace DralaRia.Model.BaseTypes
{
    public class InfoCard
    {
        public string ShortDescription { get; set; }
        public List<InfoField> InfoFields { get; } = new List<InfoField>();
    }

    public class InfoField
    {
        public string Identifier { get; set; }
        public string InfoFieldValue { get; set; }
    }
}

namespace DralaRia.Common.Enums
{
    public enum NullableBool { False, True }
}
