namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Фильтр поля суммового типа
	/// </summary>
	public class GridColumnAmountFilter : BaseGridColumnFilter
	{
		/// <summary>
		/// Значение от
		/// </summary>
		public decimal? Min
		{
			// A null bound leaves that side of the range open.
			get;
			set;
		}

		/// <summary>
		/// Значение по
		/// </summary>
		public decimal? Max
		{
			get;
			set;
		}
	}
}
