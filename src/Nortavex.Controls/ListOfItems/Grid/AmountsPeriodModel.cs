namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Модель диалогового окна выбора периода сумм 
	/// </summary>
	internal class AmountsPeriodModel : ModalViewModel<AmountsPeriodModelLayout, AmountsPeriodModelItem>
	{
	}
}
