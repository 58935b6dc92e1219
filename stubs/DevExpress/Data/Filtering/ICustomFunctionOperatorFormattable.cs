// Stand-in for DevExpress.Data.Filtering.ICustomFunctionOperatorFormattable (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.Data.Filtering
{
    public interface ICustomFunctionOperatorFormattable
    {
    }
}
