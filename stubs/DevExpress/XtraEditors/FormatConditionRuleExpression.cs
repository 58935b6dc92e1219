// Stand-in for DevExpress.XtraEditors.FormatConditionRuleExpression (no registry serves
// DevExpress): a conditional format whose condition is a criteria-language expression over the
// fields of a row; PredefinedName names the look a fitting row or cell takes.
using System.ComponentModel;
using DevExpress.Data.Filtering;
using DevExpress.Data.Filtering.Helpers;

namespace DevExpress.XtraEditors
{
    public class FormatConditionRuleExpression : FormatConditionRuleBase
    {
        public string Expression { get; set; }

        public string PredefinedName { get; set; }

        /// <summary>The look a fitting row or cell takes when no PredefinedName is given.</summary>
        public DevExpress.Utils.AppearanceObject Appearance { get; } = new DevExpress.Utils.AppearanceObject();

        /// <summary>True when the expression holds for the row (an empty expression holds for none).</summary>
        public override bool IsFit(object value)
        {
            var criteria = CriteriaOperator.TryParse(Expression);
            if (criteria == null || value == null)
            {
                return false;
            }

            try
            {
                return new ExpressionEvaluator(TypeDescriptor.GetProperties(value), criteria, false).Fit(value);
            }
            catch (InvalidPropertyPathException)
            {
                return false;
            }
        }
    }
}
