// Stand-in for DevExpress.XtraPivotGrid.Data.PivotGridViewInfoData (no registry serves DevExpress): the view data of a grid; it
// creates the view info (CreateViewInfo) and the field list window (CreateCustomizationForm).
using DevExpress.XtraPivotGrid.Customization;
using DevExpress.XtraPivotGrid.ViewInfo;

namespace DevExpress.XtraPivotGrid.Data
{
    public class PivotGridViewInfoData : PivotGridData
    {
        private PivotGridViewInfo _viewInfo;

        public PivotGridViewInfoData()
        {
        }

        public PivotGridViewInfoData(IViewInfoControl control)
            : base(control)
        {
        }

        /// <summary>Whether the field list shows fields in folders.</summary>
        public virtual bool ShowCustomizationTree => false;

        public PivotGridViewInfo ViewInfo => _viewInfo ?? (_viewInfo = CreateViewInfo());

        protected virtual CustomizationForm CreateCustomizationForm(CustomizationFormStyle style)
        {
            return new CustomizationForm(this, style);
        }

        protected virtual PivotGridViewInfo CreateViewInfo()
        {
            return new PivotGridViewInfo(this);
        }

        internal CustomizationForm CreateCustomizationFormInternal(CustomizationFormStyle style)
        {
            return CreateCustomizationForm(style);
        }
    }
}
