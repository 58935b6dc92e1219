/*
 * Tree box used by ExtendCustomizationForm. It builds the fields tree with the stored folder names
 * and uses ExtendCustomizationItemViewInfo for every item, so both the folder grouping and the
 * filter shading come from here.
 */
using DevExpress.XtraPivotGrid.Customization;
using DevExpress.XtraPivotGrid.Customization.ViewInfo;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    internal class ExtendCustomizationTreeBox : PivotCustomizationTreeBox
    {
        private readonly string _dimensionsFolderName;
        private readonly string _measuresFolderName;

        public ExtendCustomizationTreeBox(
            CustomizationForm form,
            string dimensionsFolderName,
            string measuresFolderName)
            : base(form)
        {
            // Null names are rejected because they pass straight into the fields tree and its node
            // factory.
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
        /// The base's CustomizationFields and Data reach the node factory through this tree,
        /// together with the folder names.
        /// </summary>
        protected override PivotCustomizationFieldsTreeBase CreateFieldsTree()
        {
            return new ExtendCustomizationFieldsTree(
                CustomizationFields,
                Data,
                _dimensionsFolderName,
                _measuresFolderName);
        }

        /// <summary>
        /// Called once per visual item, so each item gets the filter shading check when painted.
        /// </summary>
        protected override CustomizationItemViewInfo CreateItemViewInfo(
            IVisualCustomizationTreeItem item)
        {
            return new ExtendCustomizationItemViewInfo(this, item);
        }
    }
}
