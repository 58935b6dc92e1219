/*
 * Model for the multi-select list; its item is the collection of selectable entries.
 */
using System.Collections.Generic;
using OblaTec.BW2Browser;
using DevExpress.XtraLayout;

namespace Nortavex.Controls.SelectionItem
{
	internal class SelectionItemsModel : ModalViewModel<ModalViewModelLayout, 
		ICollection<SelectableItemInfo>>
	{
	}
}
