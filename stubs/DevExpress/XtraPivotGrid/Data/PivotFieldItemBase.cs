// Stand-in for DevExpress.XtraPivotGrid.Data.PivotFieldItemBase (no registry serves DevExpress): a field as the view and the field list
// see it.
namespace DevExpress.XtraPivotGrid.Data
{
    public class PivotFieldItemBase
    {
        public PivotFieldItemBase(PivotGridField field)
        {
            Field = field;
        }

        public PivotGridField Field { get; }

        public PivotGridAllowedAreas AllowedAreas => Field.AllowedAreas;

        public string Caption => Field.HeaderText;

        public string DisplayFolder => Field.DisplayFolder;

        /// <summary>The number of values the field's filter hides.</summary>
        public int FilterValuesCount => Field.ExcludedValues.Count;
    }
}
