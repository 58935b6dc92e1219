namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// Представление экспортера объекта информационной базы
    /// </summary>
    public interface IExporter
    {
        /// <summary>
        /// Выполнить экспорт объекта информационной базы
        /// </summary>
        ItemExportStatus Export();
    }
}
