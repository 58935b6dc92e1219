// Stand-in for DevExpress.XtraEditors.Controls.BorderStyles (no registry serves DevExpress): the
// border an editor or view draws.
namespace DevExpress.XtraEditors.Controls
{
    public enum BorderStyles
    {
        Default,
        NoBorder,
        Simple,
        Flat,
        UltraFlat,
    }
}
