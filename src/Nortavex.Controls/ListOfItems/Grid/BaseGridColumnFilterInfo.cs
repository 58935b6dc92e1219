namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Информация о фильтре поля базового типа 
	/// </summary>
	public abstract class BaseGridColumnFilterInfo
	{

	}
}
