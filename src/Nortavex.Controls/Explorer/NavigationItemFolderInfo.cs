namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Сведения о папке в навигации.
    /// </summary>
    public class NavigationItemFolderInfo : CaptionInfo
    {
        /// <summary>
        /// Идентификатор папки.
        /// </summary>
        public long Id { get; set; }

        /// <summary>
        /// Идентификатор родительской папки.
        /// </summary>
        public long ParentId { get; set; }

        /// <summary>
        /// Идентификатор представления фильтра для таблицы.
        /// </summary>
        public long GridFilterId { get; set; }

        /// <summary>
        /// Идентификатор объекта модели, к элементам которого присоединён данный фильтр.
        /// </summary>
        public long BusinessObjectId { get; set; }
    }
}
