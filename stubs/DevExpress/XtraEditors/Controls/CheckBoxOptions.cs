// Stand-in for DevExpress.XtraEditors.Controls.CheckBoxOptions (no registry serves DevExpress):
// the look of a check box editor's box.
namespace DevExpress.XtraEditors.Controls
{
    public class CheckBoxOptions
    {
        public CheckBoxStyle Style { get; set; }
    }
}
