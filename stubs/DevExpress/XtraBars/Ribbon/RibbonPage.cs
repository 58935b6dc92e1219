// Stand-in for DevExpress.XtraBars.Ribbon.RibbonPage (no registry serves DevExpress): a ribbon
// tab; its groups stand side by side on a WinForms TabPage.
using System.Windows.Forms;

namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonPage
    {
        private readonly FlowLayoutPanel groups;

        public RibbonPage(string text)
        {
            TabPage = new TabPage(text) { Padding = new Padding(0) };
            groups = new FlowLayoutPanel { Dock = DockStyle.Fill, WrapContents = false, Margin = new Padding(0) };
            TabPage.Controls.Add(groups);
            Groups = new RibbonPageGroupCollection(group => groups.Controls.Add(group.Panel));
        }

        public string Text
        {
            get => TabPage.Text;
            set => TabPage.Text = value;
        }

        public RibbonPageGroupCollection Groups { get; }

        internal TabPage TabPage { get; }
    }
}
