namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Информация о фильтре поля числового типа 
	/// </summary>
	public class GridColumnNumberFilterInfo: BaseGridColumnFilterInfo
	{
		/// <summary>
		/// Заголовок формы фильтра
		/// </summary>
		public string FilterFormCaption { get; set; }
	}
}
