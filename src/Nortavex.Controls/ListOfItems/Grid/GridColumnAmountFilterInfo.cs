namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Информация о фильтре поля суммового типа 
	/// </summary>
	public class GridColumnAmountFilterInfo : BaseGridColumnFilterInfo
	{
		/// <summary>
		/// Заголовок формы фильтра
		/// </summary>
		public string FilterFormCaption { get; set; }
	}
}
