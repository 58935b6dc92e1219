// Stand-in for DevExpress.XtraPivotGrid.Customization.PivotCustomizationTreeNodeDimensionBase (no registry serves DevExpress): a folder of the field
// list tree.
namespace DevExpress.XtraPivotGrid.Customization
{
    public class PivotCustomizationTreeNodeDimensionBase : PivotCustomizationTreeNodeBase
    {
        public PivotCustomizationTreeNodeDimensionBase(string caption, bool isMeasures, string name)
            : base(name, caption, null)
        {
            IsMeasures = isMeasures;
        }

        /// <summary>Whether the folder holds the measures.</summary>
        public bool IsMeasures { get; }
    }
}
