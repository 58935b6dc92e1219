// Stand-in for DevExpress.XtraBars.Ribbon.RibbonControl (no registry serves DevExpress): a
// WinForms Panel holding a TabControl, one tab a ribbon page. The application button, quick
// access toolbar and customization menus of the original are not drawn, so their options are
// kept for the caller only.
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonControl : Panel, ISupportInitialize
    {
        private const int RibbonHeight = 124;

        private readonly TabControl tabs;

        public RibbonControl()
        {
            Height = RibbonHeight;
            tabs = new TabControl { Dock = DockStyle.Fill };
            Controls.Add(tabs);
            Pages = new RibbonPageCollection(page => tabs.TabPages.Add(page.TabPage));
        }

        public RibbonBarItems Items { get; } = new RibbonBarItems();

        public RibbonBarManager Manager { get; } = new RibbonBarManager();

        public RepositoryItemCollection RepositoryItems { get; } = new RepositoryItemCollection();

        public RibbonPageCollection Pages { get; }

        public RibbonStatusBar StatusBar { get; set; }

        public RibbonCustomizationFormOptions OptionsCustomizationForm { get; } = new RibbonCustomizationFormOptions();

        public DefaultBoolean ShowDisplayOptionsMenuButton { get; set; } = DefaultBoolean.Default;

        public DefaultBoolean ShowApplicationButton { get; set; } = DefaultBoolean.Default;

        public bool ShowQatLocationSelector { get; set; } = true;

        public bool ShowToolbarCustomizeItem { get; set; } = true;

        public bool ShowItemCaptionsInQAT { get; set; }

        public RibbonQuickAccessToolbarLocation ToolbarLocation { get; set; } = RibbonQuickAccessToolbarLocation.Default;

        public void BeginInit()
        {
            SuspendLayout();
        }

        public void EndInit()
        {
            ResumeLayout(true);
        }
    }
}
