using Nortavex.Controls.SelectionItem;

namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Фильтр поля типа, выбираемого из списка
	/// </summary>
	public class GridColumnSelectionFileTypeFilter : BaseGridColumnFilter, IGridColumnSelectionFilter
	{
		/// <summary>
		/// Выбранное значение
		/// </summary>
		public SelectableItemInfo Value { get; set; }
	}
}
