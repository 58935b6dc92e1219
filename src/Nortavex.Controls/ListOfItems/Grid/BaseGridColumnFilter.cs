using System.Xml.Serialization;

namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Параметры фильтрации квалификатором для поля базового типа
	/// </summary>
	[XmlInclude(typeof(GridColumnSelectionItemFilter))]
	[XmlInclude(typeof(GridColumnDateFilter))]
	[XmlInclude(typeof(GridColumnAmountFilter))]
	[XmlInclude(typeof(GridColumnNumberFilter))]
	[XmlInclude(typeof(GridColumnSelectionFileTypeFilter))]
	public abstract class BaseGridColumnFilter
	{
		/// <summary>
		/// Название поля
		/// </summary>
		public string FieldName
		{
			// Identifies the column this filter applies to.
			get;
			set;
		}
		
		/// <summary>
        /// Заголовок
        /// </summary>
		public string Caption { get; set; }

		/// <summary>Признак доступности фильтра. Если false, недоступно выбранное значение фильтра</summary>
		public bool Enabled { get; set; } = true;
    }
}
