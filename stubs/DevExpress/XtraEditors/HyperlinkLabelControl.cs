// Stand-in for DevExpress.XtraEditors.HyperlinkLabelControl (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.XtraEditors
{
    public class HyperlinkLabelControl : LabelControl
    {
    }
}
