/*
 * Grid previewer typed to ViewGridInfo that also exposes its grid view.
 */
using Nortavex.Controls.ListOfItems.Grid;
using Nortavex.Previews.Models;

namespace Nortavex.Previews.Previewer.ListOfItems.Grid
{
    public interface IGridPreviewer : IPreviewer<ViewGridInfo>
    {
        IGridView GetGridView();
    }
}
