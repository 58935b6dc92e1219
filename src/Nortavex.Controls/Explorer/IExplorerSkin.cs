using DevExpress.Skins;
using DevExpress.Skins.XtraForm;
using DevExpress.XtraBars;
using System.Windows.Forms;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Represent Explorer view skin interface for any windows Explorer view
    /// </summary>
    public interface IExplorerSkin
    {
        /// <summary>
        /// Gets form painter
        /// </summary>
        /// <param name="owner">Explorer view interface</param>
        /// <param name="provider">Skin provider</param>
        FormPainter GetFormPainter(Control owner, ISkinProvider provider);

        /// <summary>
        /// Refreshes the status bar items.
        /// </summary>
        /// <param name="statusBar">The status bar.</param>
        void OnRefreshStatusBarItems(Bar statusBar);
    }
}
