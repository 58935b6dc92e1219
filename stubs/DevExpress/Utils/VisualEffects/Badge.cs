// Stand-in for DevExpress.Utils.VisualEffects.Badge (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.Utils.VisualEffects
{
    public class Badge
    {
    }
}
