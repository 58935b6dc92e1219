// Stand-in for DevExpress.XtraEditors.HyperlinkLabelControl (no registry serves DevExpress): a
// LabelControl that reads its <href> markup as links (AllowHtmlString on).
namespace DevExpress.XtraEditors
{
    public class HyperlinkLabelControl : LabelControl
    {
        public HyperlinkLabelControl()
        {
            AllowHtmlString = true;
        }
    }
}
