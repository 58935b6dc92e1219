// Stand-in for DevExpress.XtraToolbox.ToolboxItem (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.XtraToolbox
{
    public class ToolboxItem
    {
    }
}
