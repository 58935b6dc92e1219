namespace Nortavex.Connectivity.DataImport
{
    /// <summary>
    /// Defines import procedure behaviour
    /// </summary>
    public enum ImportOption
    {
        /// <summary>
        /// Always creates an item
        /// </summary>
        CreateAlways = 0,

        /// <summary>
        /// Only ignores the existing items 
        /// and imports new ones only
        /// </summary>
        IgnoreExistingData = 1,

        /// <summary>
        /// Overrides existing data and creates new items
        /// </summary>
        OverrideExistingData = 2,

        /// <summary>
        /// No new item creation, only updates existing ones
        /// </summary>
        OverrideOnlyExistingData = 3,
    }
}
