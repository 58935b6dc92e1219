/*
 * Host callback that asynchronously moves focus to a given grid item.
 */
using System.Threading.Tasks;
using OblaTec.BW2Browser;

namespace Nortavex.Controls.ListOfItems.Grid
{
    public interface IGridContainerHost
    {
        Task ChangeFocusedItem(IInteractive interactive, object item);
    }
}
