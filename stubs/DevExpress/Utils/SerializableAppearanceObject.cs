// Stand-in for DevExpress.Utils.SerializableAppearanceObject (no registry serves DevExpress): an
// appearance the designer writes out.
namespace DevExpress.Utils
{
    public class SerializableAppearanceObject : AppearanceObject
    {
    }
}
