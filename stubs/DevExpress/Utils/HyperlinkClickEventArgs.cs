// Stand-in for DevExpress.Utils.HyperlinkClickEventArgs (no registry serves DevExpress): the
// address of the clicked <href=...> link of a label.
using System;

namespace DevExpress.Utils
{
    public class HyperlinkClickEventArgs : EventArgs
    {
        public HyperlinkClickEventArgs(string link, string text)
        {
            Link = link;
            Text = text;
        }

        public string Link { get; }

        public string Text { get; }
    }
}
