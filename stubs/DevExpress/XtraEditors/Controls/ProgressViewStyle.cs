// Stand-in for DevExpress.XtraEditors.Controls.ProgressViewStyle (no registry serves DevExpress).
namespace DevExpress.XtraEditors.Controls
{
    public enum ProgressViewStyle
    {
        Broken = 0,
        Solid = 1,
    }
}
