// Stand-in for DevExpress.Utils.DefaultBoolean (no registry serves DevExpress): a three-state
// option, Default meaning "as the control decides".
namespace DevExpress.Utils
{
    public enum DefaultBoolean
    {
        True = 0,
        False = 1,
        Default = 2,
    }
}
