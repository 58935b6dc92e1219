// Stand-in for DevExpress.XtraEditors.FormatConditionRuleBase (no registry serves DevExpress): a
// conditional formatting rule; IsFit says whether a value meets it.
namespace DevExpress.XtraEditors
{
    public abstract class FormatConditionRuleBase
    {
        public abstract bool IsFit(object value);
    }
}
