using Nortavex.Controls.Scheduler;

namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Информация о фильтре поля типа даты
	/// </summary>
	public class GridColumnDateFilterInfo : BaseGridColumnFilterInfo
	{
		/// <summary>
		/// Признак возможности выбора времени
		/// </summary>
		public bool WithTime { get; set; }

		/// <summary>
		/// Заголовок формы фильтра
		/// </summary>
		public string FilterFormCaption { get; set; }

		/// <summary>
		/// Доступные перечни абсолютных значений периодов для выбора
		/// </summary>
		public DateFilterOptions Options { get; set; }
	}
}
