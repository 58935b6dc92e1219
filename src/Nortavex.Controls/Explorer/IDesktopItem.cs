using System.Collections.Generic;
using System.Windows.Forms;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Represent interface for desktop item
    /// </summary>
    public interface IDesktopItem
    {
        /// <summary>
        /// Returns container inside view
        /// </summary>
        Control GetControl();

        /// <summary>
        /// Return actions for desktop view available buttons
        /// </summary>
        IEnumerable<DesktopItemActionInfo> GetDesktopItemActions();

        /// <summary>
        /// Gets the refresh action.
        /// </summary>
        DesktopItemActionButtonInfo GetRefreshAction();
    }

    /// <summary>
    /// Typed variant that adds Init with a view info derived from DesktopItemViewInfo.
    /// </summary>
    public interface IDesktopItem<TViewInfo> : IDesktopItem where TViewInfo : DesktopItemViewInfo
    {
        /// <summary>
        /// Initializes an instance of the <see cref="IDesktopItem"/> class.
        /// </summary>
        /// <param name="info">Widget information</param>
        void Init(TViewInfo info);
    }
}
