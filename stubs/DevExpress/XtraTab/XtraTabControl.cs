// Stand-in for DevExpress.XtraTab (no registry serves DevExpress): a tab control of tab pages (a
// WinForms TabControl); its pages are found by name among TabPages.
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace DevExpress.XtraTab
{
    /// <summary>
    /// DevExpress's XtraTabControl is not a WinForms TabControl. This stub derives from one and
    /// hides its TabPages with a collection that wraps the inherited pages.
    /// </summary>
    public class XtraTabControl : TabControl
    {
        public XtraTabControl()
        {
            TabPages = new XtraTabPageCollection(this);
        }

        public new XtraTabPageCollection TabPages { get; }
    }

    public class XtraTabPage : TabPage
    {
    }

    public class XtraTabPageCollection : IEnumerable<XtraTabPage>
    {
        private readonly XtraTabControl owner;

        internal XtraTabPageCollection(XtraTabControl owner)
        {
            this.owner = owner;
        }

        public XtraTabPage Add(string text)
        {
            var page = new XtraTabPage { Text = text };
            ((TabControl)owner).TabPages.Add(page);
            return page;
        }

        public void Add(XtraTabPage page)
        {
            ((TabControl)owner).TabPages.Add(page);
        }

        public void Remove(XtraTabPage page)
        {
            ((TabControl)owner).TabPages.Remove(page);
        }

        public IEnumerator<XtraTabPage> GetEnumerator()
        {
            return ((TabControl)owner).TabPages.OfType<XtraTabPage>().GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
