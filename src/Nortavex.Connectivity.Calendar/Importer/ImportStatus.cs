namespace Nortavex.Connectivity.Calendar.Importer
{
    /// <summary>
    /// Import status
    /// </summary>
    public enum ImportStatus
    {
        /// <summary>
        /// Record created
        /// </summary>
        Created,
        /// <summary>
        /// Record updated
        /// </summary>
        Updated,
        /// <summary>
        /// Record ignored
        /// </summary>
        Ignored
    }
}
