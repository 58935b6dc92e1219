/*
 * Decides how fields are grouped in the customization tree. Fields whose allowed areas are exactly
 * the data area go into the measures folder, and every other field goes into one dimensions
 * folder, both named by the constructor arguments.
 */
using DevExpress.XtraPivotGrid.Customization;
using DevExpress.XtraPivotGrid.Data;

namespace Nortavex.Controls.Pivot.PivotGrid
{
    internal class ExtendCustomizationTreeNodeFactory
        : PivotCustomizationTreeNodeFactory
    {
        private readonly string _dimensionsFolderName;
        private readonly string _measuresFolderName;


        public ExtendCustomizationTreeNodeFactory(
            PivotGridData data,
            string dimensionsFolderName,
            string measuresFolderName)
            : base(data)
        {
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


        public override string MeasuresFolderName => _measuresFolderName;


        /// <summary>
        /// The second argument marks the folder as the measures one when the name equals
        /// MeasuresFolderName. If both folder names were equal, the dimensions folder would be
        /// marked too.
        /// </summary>
        public override PivotCustomizationTreeNodeDimensionBase CreateDimensionNode(
            string dimensionName)
        {
            return new PivotCustomizationTreeNodeDimension(
                dimensionName,
                dimensionName == MeasuresFolderName,
                false,
                dimensionName);

        }


        /// <summary>
        /// AllowedAreas must equal DataArea exactly. A field allowing DataArea together with other
        /// areas falls through to the base node.
        /// </summary>
        public override PivotCustomizationTreeNodeBase CreateNode(
            PivotFieldItemBase field)
        {
            if (field.AllowedAreas == DevExpress.XtraPivotGrid.PivotGridAllowedAreas.DataArea)
            {
                return CreateMeasureNode(field);
            }

            return base.CreateNode(field);
        }


        /// <summary>
        /// Uses the same exact test as CreateNode, so measure nodes always land in the measures
        /// folder.
        /// </summary>
        public override string GetDimensionName(
            PivotFieldItemBase field)
        {
            if (field.AllowedAreas == DevExpress.XtraPivotGrid.PivotGridAllowedAreas.DataArea)
            {
                return MeasuresFolderName;
            }

            return _dimensionsFolderName;
        }
    }
}
