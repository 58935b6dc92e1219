// Stand-in for DevExpress.Utils.Drawing.ObjectInfoArgs (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.Utils.Drawing
{
    public class ObjectInfoArgs
    {
    }
}
