namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// Counterpart of IExporter; the result tells the caller whether to retry or skip.
    /// </summary>
    public interface IImporter
    {
        /// <summary>
        /// Выполнить импорт объекта информационной базы
        /// </summary>
        ItemImportStatus Import();
    };
}
