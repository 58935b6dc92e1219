namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Элемент модели диалогового окна выбора периода сумм 
	/// </summary>
	internal class AmountsPeriodModelItem
	{
		/// <summary>
		/// Начало
		/// </summary>
		public decimal? Min { get; set; }

		/// <summary>
		/// Окончание
		/// </summary>
		public decimal? Max { get; set; }
	}
}
