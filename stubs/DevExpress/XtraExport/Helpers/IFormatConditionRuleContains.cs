// Stand-in for DevExpress.XtraExport.Helpers.IFormatConditionRuleContains (no registry serves
// DevExpress): export view of a conditional formatting rule and the formatting it applies.
using DevExpress.Export.Xl;

namespace DevExpress.XtraExport.Helpers
{
    public interface IFormatConditionRuleContains
    {
        XlDifferentialFormatting Appearance { get; }
    }
}
