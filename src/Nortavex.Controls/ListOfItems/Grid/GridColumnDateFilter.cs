namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Фильтр поля даты
	/// </summary>
	public class GridColumnDateFilter : BaseGridColumnFilter
	{
		/// <summary>
		/// Значение
		/// </summary>
		public GridColumnDateFilterValue Value
		{
			// Either an absolute or a relative value; both subtypes are registered for XML.
			get;
			set;
		}
	}
}
