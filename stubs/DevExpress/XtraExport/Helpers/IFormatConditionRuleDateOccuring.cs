// Stand-in for DevExpress.XtraExport.Helpers.IFormatConditionRuleDateOccuring (no registry serves
// DevExpress): export view of a conditional formatting rule and the formatting it applies.
using DevExpress.Export.Xl;

namespace DevExpress.XtraExport.Helpers
{
    public interface IFormatConditionRuleDateOccuring
    {
        XlDifferentialFormatting Formatting { get; }
    }
}
