// Stand-in for DevExpress.XtraBars.Ribbon.RibbonPage (no registry serves DevExpress): a ribbon
// tab; its groups stand side by side on a WinForms TabPage.
using System.Windows.Forms;

namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonPage : System.ComponentModel.Component
    {
        private readonly FlowLayoutPanel groups;

        public RibbonPage()
            : this(null)
        {
        }

        public RibbonPage(string text)
        {
            TabPage = new TabPage(text) { Padding = new Padding(0) };
            groups = new FlowLayoutPanel { Dock = DockStyle.Fill, WrapContents = false, Margin = new Padding(0) };
            TabPage.Controls.Add(groups);
            Groups = new RibbonPageGroupCollection(this, ShowGroups);
        }

        public string Name { get; set; }

        public string Text
        {
            get => TabPage.Text;
            set => TabPage.Text = value;
        }

        public RibbonPageGroupCollection Groups { get; }

        private bool visible = true;

        public bool Visible
        {
            get => visible;
            set
            {
                visible = value;
                VisibleChanged?.Invoke();
            }
        }

        internal System.Action VisibleChanged { get; set; }

        internal TabPage TabPage { get; }

        public RibbonPageGroup GetGroupByName(string name)
        {
            foreach (var group in Groups)
            {
                if (group.Name == name)
                {
                    return group;
                }
            }

            return null;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                TabPage.Dispose();
            }

            base.Dispose(disposing);
        }

        private void ShowGroups()
        {
            groups.Controls.Clear();
            foreach (var group in Groups)
            {
                groups.Controls.Add(group.Panel);
            }
        }
    }
}
