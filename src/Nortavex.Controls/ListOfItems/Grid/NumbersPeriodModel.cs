namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Модель диалогового окна выбора периода чисел (и дат) 
	/// </summary>
	internal class NumbersPeriodModel : ModalViewModel<NumbersPeriodModelLayout, NumbersPeriodModelItem>
	{}
}
