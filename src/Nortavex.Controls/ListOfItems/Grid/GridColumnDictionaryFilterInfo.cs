using System.Collections.Generic;
using Nortavex.Controls.SelectionItem;
#pragma warning disable 1591

namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Информация о фильтре поля типа справочника 
	/// </summary>
	public class GridColumnDictionaryFilterInfo : BaseGridColumnFilterInfo
	{
		/// <summary>
		/// The entries offered for picking in this filter.
		/// </summary>
		public ICollection<SelectableItemInfo> Items { get; set; }
	}
}
