/*
 * Data object of ExtendPivotGridControl. It creates ExtendCustomizationForm, which carries the
 * folder names, for the field list, and ExtendPivotGridViewInfo for headers and their filter
 * popups.
 */
using System;
using DevExpress.XtraPivotGrid;
using DevExpress.XtraPivotGrid.Customization;
using DevExpress.XtraPivotGrid.Data;
using DevExpress.XtraPivotGrid.ViewInfo;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    internal class ExtendPivotGridViewInfoData : PivotGridViewInfoData
    {
        private readonly string _dimensionsFolderName;
        private readonly string _measuresFolderName;

        /// <summary>
        /// Leaves both folder names null, so creating a customization form from this instance
        /// throws ArgumentNullException.
        /// </summary>
        public ExtendPivotGridViewInfoData()
        { }


        public ExtendPivotGridViewInfoData(
            IViewInfoControl control,
            string dimensionsFolderName,
            string measuresFolderName)
            : base(control)
        {
            // Names are checked here so a missing static value on the control fails at
            // construction rather than when the form opens.
            if (dimensionsFolderName == null)
            {
                throw new ArgumentNullException(nameof(dimensionsFolderName));
            }

            if (measuresFolderName == null)
            {
                throw new ArgumentNullException(nameof(measuresFolderName));
            }

            _dimensionsFolderName = dimensionsFolderName;
            _measuresFolderName = measuresFolderName;
        }


        /// <summary>
        /// The folder tree is shown only when OptionsView.GroupFieldsInCustomizationWindow is true.
        /// </summary>
        public override bool ShowCustomizationTree => OptionsView.GroupFieldsInCustomizationWindow;


        /// <summary>
        /// Hands this data object and the stored names to the form, which passes them on to its
        /// tree box.
        /// </summary>
        protected override CustomizationForm CreateCustomizationForm(
            CustomizationFormStyle style)
        {
            return new ExtendCustomizationForm(
                this,
                style,
                _dimensionsFolderName,
                _measuresFolderName);
        }

        protected override PivotGridViewInfo CreateViewInfo()
        {
            return new ExtendPivotGridViewInfo(this);
        }
    }
}
