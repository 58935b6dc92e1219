namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Фильтр поля числового типа
	/// </summary>
	public class GridColumnNumberFilter : BaseGridColumnFilter
	{
		/// <summary>
		/// Значение от
		/// </summary>
		public int? From { get; set; }

		/// <summary>
		/// Значение по
		/// </summary>
		public int? To { get; set; }
	}
}
