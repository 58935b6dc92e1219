namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// Результат импорта объекта информационной базы
    /// </summary>
    public enum ItemImportStatus
    {
        /// <summary>
        /// Mirrors ItemExportStatus value for value, with Success as zero.
        /// </summary>
        Success = 0,
        Retry,
        Fail,
        Ignore
    };
}
