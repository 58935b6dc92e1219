// Stand-in for DevExpress.Utils.Menu.DXSubMenuItem (no registry serves DevExpress): a menu entry
// that opens nested entries.
using System;

namespace DevExpress.Utils.Menu
{
    public class DXSubMenuItem : DXMenuItem
    {
        public DXSubMenuItem()
        {
        }

        public DXSubMenuItem(string caption)
            : base(caption)
        {
        }

        public event EventHandler BeforePopup;

        public DXMenuItemCollection Items { get; } = new DXMenuItemCollection();

        /// <summary>Raises BeforePopup, as opening the submenu does.</summary>
        public void OnBeforePopup()
        {
            BeforePopup?.Invoke(this, EventArgs.Empty);
        }
    }
}
