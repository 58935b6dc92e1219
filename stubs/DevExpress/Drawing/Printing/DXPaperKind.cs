// Stand-in for DevExpress.Drawing.Printing.DXPaperKind (no registry serves DevExpress): the
// paper sizes a report may be printed on.
namespace DevExpress.Drawing.Printing
{
    public enum DXPaperKind
    {
        Custom = 0,
        Letter = 1,
        A3 = 8,
        A4 = 9,
        A5 = 11,
    }
}
