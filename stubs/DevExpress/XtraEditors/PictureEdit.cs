// Stand-in for DevExpress.XtraEditors.PictureEdit (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.XtraEditors
{
    public class PictureEdit : System.Windows.Forms.PictureBox
    {
    }
}
