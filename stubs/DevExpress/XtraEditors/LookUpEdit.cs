// Stand-in for DevExpress.XtraEditors.LookUpEdit (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.XtraEditors
{
    public class LookUpEdit : System.Windows.Forms.ComboBox
    {
    }
}
