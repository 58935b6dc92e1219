using System.Collections.Generic;
#pragma warning disable 1591

namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Информация о параметрах обновления данных грида 
	/// </summary>
	public class GridServerSideRefreshDataInfo
	{
		/// <summary>
		/// Текст поиска
		/// </summary>
		public string SearchingText { get; internal set; }

		/// <summary>
		/// Фильтры полей 
		/// </summary>
		public IEnumerable<BaseGridColumnFilter> GridColumnFilters { get; internal set; }

		/// <summary>
		/// Сортировка полей
		/// </summary>
		public IEnumerable<GridColumnSortInfo> SortedColumns { get; internal set; }
	}
}
