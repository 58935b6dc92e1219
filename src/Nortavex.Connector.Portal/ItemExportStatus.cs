namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// Результат экспорта объекта информационной базы
    /// </summary>
    public enum ItemExportStatus
    {
        /// <summary>
        /// Success is zero and is the default; the others follow in order.
        /// </summary>
        Success = 0,
        Retry,
        Fail,
        Ignore
    }
}
