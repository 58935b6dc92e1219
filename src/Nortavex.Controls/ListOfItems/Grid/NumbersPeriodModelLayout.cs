namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Модель компоновки диалогового окна выбора периода чисел (и дат) 
	/// </summary>
	internal class NumbersPeriodModelLayout : ModalViewModelLayout
	{
		/// <summary>
		/// Название для ввода начала
		/// </summary>
		public string FromCaption { get; set; }

		/// <summary>
		/// Название для ввода окончания
		/// </summary>
		public string ToCaption { get; set; }
	}
}
