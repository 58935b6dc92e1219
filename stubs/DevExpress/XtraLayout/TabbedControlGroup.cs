// Stand-in for DevExpress.XtraLayout.TabbedControlGroup (no registry serves DevExpress): layout
// groups shown as the pages of a WinForms TabControl.
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using DevExpress.Utils;

namespace DevExpress.XtraLayout
{
    public class TabbedControlGroup : BaseLayoutItem
    {
        private readonly TabControl tabs = new TabControl();
        private readonly List<LayoutControlGroup> pages = new List<LayoutControlGroup>();

        public TabbedControlGroup()
        {
            tabs.SelectedIndexChanged += (s, e) => SelectedPageChanged?.Invoke(this, EventArgs.Empty);
        }

        public event EventHandler SelectedPageChanged;

        public event ItemCustomDrawEventHandler CustomDraw;

        public IReadOnlyList<LayoutControlGroup> TabPages => pages;

        public int SelectedTabPageIndex
        {
            get => tabs.SelectedIndex;
            set => tabs.SelectedIndex = value;
        }

        /// <summary>
        /// HeaderAutoFill is only stored in this stub and is never passed to the TabControl. In
        /// DevExpress, True stretches the tab headers across the group's width.
        /// </summary>
        public DefaultBoolean HeaderAutoFill { get; set; }

        public AppearanceObject AppearanceGroup { get; } = new AppearanceObject();

        public TabbedGroupAppearances AppearanceTabPage { get; } = new TabbedGroupAppearances();

        internal override Control Host => tabs;

        /// <summary>
        /// The height is fixed at 200 pixels, whatever the pages hold.
        /// </summary>
        internal override int PreferredHeight => 200;

        internal override bool Stretches => true;

        /// <summary>A new page (a layout group without borders) at the end.</summary>
        public LayoutControlGroup AddTabPage(string text = null)
        {
            var group = new LayoutControlGroup { Text = text, GroupBordersVisible = false, TextVisible = false };
            var page = new TabPage(text ?? string.Empty);
            group.Host.Dock = DockStyle.Fill;
            page.Controls.Add(group.Host);
            group.TextChangedAction = () => page.Text = group.Text ?? string.Empty;
            pages.Add(group);
            tabs.TabPages.Add(page);
            return group;
        }

        internal void RaiseCustomDraw(ItemCustomDrawEventArgs e)
        {
            CustomDraw?.Invoke(this, e);
        }
    }

    public class TabbedGroupAppearances
    {
        public AppearanceObject Header { get; } = new AppearanceObject();

        public AppearanceObject HeaderActive { get; } = new AppearanceObject();
    }
}
