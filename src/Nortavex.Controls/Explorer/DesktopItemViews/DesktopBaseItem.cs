/*
 * Abstract base for WinForms desktop item views, typed by a view-info class. It keeps the skin
 * given at construction and offers a refresh button action that reruns the subclass's LoadData.
 */
using OblaTec.BW2Browser.Skin;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Nortavex.Controls.Explorer.DesktopItemViews
{
    internal abstract class DesktopBaseItem<TViewInfo> : UserControl where TViewInfo : DesktopItemViewInfo
    {
        protected readonly ISkin skin;

        public DesktopBaseItem(ISkin skin)
        {
            this.skin = skin;
        }

        protected TViewInfo info { get; set; }

        public System.Windows.Forms.Control GetControl()
        {
            return this;
        }

        public virtual DesktopItemActionButtonInfo GetRefreshAction()
        {
            // The sender and item arguments are ignored; each click just awaits LoadData.
            return new DesktopItemActionButtonInfo() { Action = async (s, item) => await LoadData() };
        }

        protected abstract Task LoadData();
    }
}
