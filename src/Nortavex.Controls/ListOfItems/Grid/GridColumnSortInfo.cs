#pragma warning disable 1591

namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Информация о сортировке поля грида 
	/// </summary>
	public class GridColumnSortInfo
	{
		/// <summary>
		/// Название поля
		/// </summary>
		public string FieldName { get; set; }

		/// <summary>
		/// Индекс сортировки
		/// </summary>
		public int SortIndex { get; set; }

		/// <summary>
		/// Порядок сортировки
		/// </summary>
		public GridColumnSortOrder SortOrder { get; set; }
	}
}
