// Stand-in for DevExpress.Utils.Serializing.XtraSerializablePropertyAttribute (no registry serves
// DevExpress): marks a property that a layout save writes out.
namespace DevExpress.Utils.Serializing
{
    public class XtraSerializablePropertyAttribute : System.Attribute
    {
    }
}
