using System.Collections.Generic;

namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Общие настройки пользователя
	/// </summary>
	public class GridViewLayoutUserSettings
	{
		/// <summary>
		/// Сортировка и порядок столбцов
		/// </summary>
		public string GridLayoutXml { get; set; }

		/// <summary>
		/// Пользовательские фильтры
		/// </summary>
		public List<BaseGridColumnFilter> Filters { get; set; }
	}
}
