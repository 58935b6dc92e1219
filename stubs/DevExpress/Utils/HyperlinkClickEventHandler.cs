// Stand-in for DevExpress.Utils.HyperlinkClickEventHandler (no registry serves DevExpress).
namespace DevExpress.Utils
{
    public delegate void HyperlinkClickEventHandler(object sender, HyperlinkClickEventArgs e);
}
