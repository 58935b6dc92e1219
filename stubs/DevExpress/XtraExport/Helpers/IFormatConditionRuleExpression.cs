// Stand-in for DevExpress.XtraExport.Helpers.IFormatConditionRuleExpression (no registry serves
// DevExpress): export view of a conditional formatting rule and the formatting it applies.
using DevExpress.Export.Xl;

namespace DevExpress.XtraExport.Helpers
{
    public interface IFormatConditionRuleExpression
    {
        XlDifferentialFormatting Appearance { get; }
    }
}
