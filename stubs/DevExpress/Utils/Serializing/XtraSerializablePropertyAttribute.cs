// Stand-in for DevExpress.Utils.Serializing.XtraSerializablePropertyAttribute (no registry serves DevExpress): the type the parts name; its members follow their callers.
namespace DevExpress.Utils.Serializing
{
    public class XtraSerializablePropertyAttribute : System.Attribute
    {
    }
}
