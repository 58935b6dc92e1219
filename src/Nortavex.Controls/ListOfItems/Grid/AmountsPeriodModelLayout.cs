namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Модель компоновки диалогового окна выбора периода сумм 
	/// </summary>
	internal class AmountsPeriodModelLayout : ModalViewModelLayout
	{
		/// <summary>
		/// Название для ввода минимального значения
		/// </summary>
		public string MinCaption { get; set; }

		/// <summary>
		/// Название для ввода максимального значения
		/// </summary>
		public string MaxCaption { get; set; }

	}
}
