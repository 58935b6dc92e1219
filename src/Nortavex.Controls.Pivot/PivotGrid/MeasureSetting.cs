namespace Nortavex.Controls.Pivot.PivotGrid
{
    /// <summary>
    /// Settings for one measure. Formula names the fields that are aggregated. AreaIndex sets the
    /// order among measures, and Name is used only by XML serialization.
    /// </summary>
    public class MeasureSetting
    {
        /// <summary>
        ///     Caption which will be displayed to the user.
        /// </summary>
        public string Caption { get; set; }

        /// <summary>
        ///     Contains fields from which should be measure (aggregated).
        /// </summary>
        public Formula Formula { get; set; }

        /// <summary>
        ///     Unique name (used only by XML serializer).
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        ///     Index (order) of measure in list of measures.
        /// </summary>
        public int AreaIndex { get; set; }

        /// <summary>
        ///     Visible in PivotGridControl.
        /// </summary>
        public bool Visible { get; set; }
    }
}
