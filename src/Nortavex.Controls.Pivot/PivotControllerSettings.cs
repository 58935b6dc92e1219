namespace Nortavex.Controls.Pivot
{
    /// <summary>
    /// Additional settings for Pivot data source.
    /// Sql statement is altered when setting are applied.
    /// </summary>
    public class PivotControllerSettings
    {
        /// <summary>
        /// Which column id filter values.
        /// </summary>
        public string FilterIdColumn { get; set; }

        /// <summary>
        /// Comma separated keys for where clause.
        /// Example: 34,65,768,23
        /// </summary>
        public string FilterKeys { get; set; }

        /// <summary>
        /// Apply filters when this statement is found.
        /// </summary>
        public string SqlStatementForReplace { get; set; }
    }
}
