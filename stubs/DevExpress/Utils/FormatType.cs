// Stand-in for DevExpress.Utils.FormatType (no registry serves DevExpress): how a FormatInfo's
// format string is applied.
namespace DevExpress.Utils
{
    public enum FormatType
    {
        None,
        Numeric,
        DateTime,
        Custom
    }
}
