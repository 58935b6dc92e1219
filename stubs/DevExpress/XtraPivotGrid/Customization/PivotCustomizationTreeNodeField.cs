// Stand-in for DevExpress.XtraPivotGrid.Customization.PivotCustomizationTreeNodeField (no registry serves DevExpress): a field node of the field list.
using DevExpress.XtraPivotGrid.Data;

namespace DevExpress.XtraPivotGrid.Customization
{
    public class PivotCustomizationTreeNodeField : PivotCustomizationTreeNodeBase
    {
        public PivotCustomizationTreeNodeField(PivotFieldItemBase field, bool isMeasure)
            : base(field.Field.Name ?? field.Field.FieldName, field.Caption, field)
        {
            IsMeasure = isMeasure;
        }

        public bool IsMeasure { get; }
    }
}
