using OblaTec.BW2Browser.Controls;
using Nortavex.BW2Client.Extensions.Grid;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.MenuActions.MenuItem;

namespace Nortavex.Controls.CRM.Documents
{
    /// <summary>
    /// Document explorer view interface
    /// </summary>
    public interface IDocumentExplorerView : IMenuProvider, IMenuProcessor
    {
        /// <summary>
        /// Init document explorer view
        /// </summary>
        /// <param name="info">Document explorer view information</param>
        /// <param name="navigationControlInfo">Navigation control information</param>
        void Init(DocumentExplorerViewInfo info, NavigationControlInfo navigationControlInfo);

        /// <summary>
        /// Passes the controller that keeps the view's items updated automatically.
        /// </summary>
        void InitAutoupdate(IItemAutoupdateController autoupdateController);
    }
}
