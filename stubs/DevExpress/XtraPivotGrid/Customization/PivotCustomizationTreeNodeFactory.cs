// Stand-in for DevExpress.XtraPivotGrid.Customization.PivotCustomizationTreeNodeFactory (no registry serves DevExpress): makes the folder and field
// nodes of the field list and names the folder of each field (its DisplayFolder by default).
using DevExpress.XtraPivotGrid.Data;

namespace DevExpress.XtraPivotGrid.Customization
{
    public class PivotCustomizationTreeNodeFactory
    {
        public PivotCustomizationTreeNodeFactory(PivotGridData data)
        {
            Data = data;
        }

        public PivotGridData Data { get; }

        public virtual string MeasuresFolderName => "Measures";

        public virtual PivotCustomizationTreeNodeDimensionBase CreateDimensionNode(string dimensionName)
        {
            return new PivotCustomizationTreeNodeDimension(dimensionName, dimensionName == MeasuresFolderName, false, dimensionName);
        }

        public virtual PivotCustomizationTreeNodeBase CreateNode(PivotFieldItemBase field)
        {
            return new PivotCustomizationTreeNodeField(field, false);
        }

        public virtual string GetDimensionName(PivotFieldItemBase field)
        {
            return field.DisplayFolder ?? string.Empty;
        }

        protected PivotCustomizationTreeNodeBase CreateMeasureNode(PivotFieldItemBase field)
        {
            return new PivotCustomizationTreeNodeField(field, true);
        }
    }
}
