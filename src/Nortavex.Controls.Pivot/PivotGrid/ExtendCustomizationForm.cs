/*
 * Customization form that keeps the two folder names and passes them to its own tree box, so the
 * field list uses the custom dimension and measure grouping.
 */
using DevExpress.XtraEditors.Customization;
using DevExpress.XtraPivotGrid.Customization;
using DevExpress.XtraPivotGrid.Data;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    internal class ExtendCustomizationForm : CustomizationForm
    {
        private readonly string _dimensionsFolderName;
        private readonly string _measuresFolderName;

        public ExtendCustomizationForm(
            PivotGridViewInfoData data,
            CustomizationFormStyle style,
            string dimensionsFolderName,
            string measuresFolderName)
            : base(data, style)
        {
            // Both names are rejected when null up front, because the tree box and node factory
            // created later reject null too.
            if (dimensionsFolderName == null)
            {
                throw new System.ArgumentNullException(nameof(dimensionsFolderName));
            }

            if (measuresFolderName == null)
            {
                throw new System.ArgumentNullException(nameof(measuresFolderName));
            }

            _dimensionsFolderName = dimensionsFolderName;
            _measuresFolderName = measuresFolderName;
        }


        /// <summary>
        /// The base form calls this to build its list box. Returning ExtendCustomizationTreeBox is
        /// what brings in the custom tree.
        /// </summary>
        protected override CustomizationListBoxBase CreateCustomizationListBox()
        {
            return new ExtendCustomizationTreeBox(this, _dimensionsFolderName, _measuresFolderName);
        }
    }
}
