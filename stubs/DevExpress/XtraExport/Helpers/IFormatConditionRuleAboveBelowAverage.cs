// Stand-in for DevExpress.XtraExport.Helpers.IFormatConditionRuleAboveBelowAverage (no registry serves
// DevExpress): export view of a conditional formatting rule and the formatting it applies.
using DevExpress.Export.Xl;

namespace DevExpress.XtraExport.Helpers
{
    public interface IFormatConditionRuleAboveBelowAverage
    {
        XlDifferentialFormatting Formatting { get; }
    }
}
