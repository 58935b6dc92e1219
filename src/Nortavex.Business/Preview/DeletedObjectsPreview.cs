/*
 * Suppresses the context menu of tree grids in this preview: the base handler runs first, then the
 * popup menu is emptied and the event is marked handled.
 */
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Controls;

namespace Nortavex.Business.Preview
{
    public class DeletedObjectsPreview : BusinessSuiteBase
    {
        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);

            if (sender is TreeGrid && e is TreeGrid.OnShowPopupMenu)
            {
                (e as TreeGrid.OnShowPopupMenu).MenuBar.Clear();
                e.Handled = true;
            }
        }
    }
}
