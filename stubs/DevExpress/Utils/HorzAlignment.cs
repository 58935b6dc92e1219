// Stand-in for DevExpress.Utils.HorzAlignment (no registry serves DevExpress): where text sits
// across its cell.
namespace DevExpress.Utils
{
    public enum HorzAlignment
    {
        Default,
        Near,
        Center,
        Far,
    }
}
