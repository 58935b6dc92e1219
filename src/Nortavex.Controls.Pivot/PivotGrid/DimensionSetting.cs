namespace Nortavex.Controls.Pivot.PivotGrid
{
    /// <summary>
    /// Settings for one dimension field. Caption is what the user sees, FieldName names the source
    /// column and Name is only used to tell settings apart when serialized to XML. AreaIndex orders
    /// fields within the chosen DimensionArea.
    /// </summary>
    public class DimensionSetting
    {
        /// <summary>
        ///     Caption which will be displayed to the user.
        /// </summary>
        public string Caption { get; set; }

        /// <summary>
        ///     Selected area.
        /// </summary>
        public DimensionArea DimensionArea { get; set; }

        /// <summary>
        ///     Source field name.
        /// </summary>
        public string FieldName { get; set; }

        /// <summary>
        ///     Unique name (used only by XML serializer).
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        ///     Custom formatter which is used by MIS to translate some values.
        /// </summary>
        public SpecialFormatter SpecialFormatter { get; set; }

        /// <summary>
        ///     Translation format for lookup values.
        /// </summary>
        public TranslationFormat TranslationFormat { get; set; }

        /// <summary>
        ///     Area index (order).
        /// </summary>
        public int AreaIndex { get; set; }

        /// <summary>
        ///     Visible in PivotGridControl.
        /// </summary>
        public bool Visible { get; set; }

        /// <summary>
        ///     Guid of caller browse. Used only by special formatters and only
        ///     if must be browse reloaded (MIS BP case).
        /// </summary>
        public string BrowseGuid { get; set; }
    }
}
