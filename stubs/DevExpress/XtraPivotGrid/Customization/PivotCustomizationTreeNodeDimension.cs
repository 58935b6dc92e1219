// Stand-in for DevExpress.XtraPivotGrid.Customization.PivotCustomizationTreeNodeDimension (no registry serves DevExpress): a folder node; when
// isKpiFolder is set it stays expandable while empty.
namespace DevExpress.XtraPivotGrid.Customization
{
    public class PivotCustomizationTreeNodeDimension : PivotCustomizationTreeNodeDimensionBase
    {
        private readonly bool _isKpiFolder;

        public PivotCustomizationTreeNodeDimension(string caption, bool isMeasures, bool isKpiFolder, string name)
            : base(caption, isMeasures, name)
        {
            _isKpiFolder = isKpiFolder;
        }

        public override bool CanExpand => _isKpiFolder || base.CanExpand;
    }
}
