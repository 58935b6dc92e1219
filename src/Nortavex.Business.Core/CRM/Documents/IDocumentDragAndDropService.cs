/*
 * Declares handling a tree grid document drag-and-drop event for an owner business item.
 */
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.Controls.TreeGrid;

namespace Nortavex.Business.CRM.Documents
{
	public interface IDocumentDragAndDropService
	{
		void HandleDocumentDragAndDropEvent(DragDropEvent e, BusinessItem ownerBi);
	}
}
