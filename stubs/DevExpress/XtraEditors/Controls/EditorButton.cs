// Stand-in for DevExpress.XtraEditors.Controls.EditorButton (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.XtraEditors.Controls
{
    public class EditorButton
    {
    }
}
