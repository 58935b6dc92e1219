namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Элемент модели диалогового окна выбора периода чисел (и дат) 
	/// </summary>
	internal class NumbersPeriodModelItem
	{
		/// <summary>
		/// Начало
		/// </summary>
		public int? From { get; set; }

		/// <summary>
		/// Окончание
		/// </summary>
		public int? To { get; set; }
	}
}
