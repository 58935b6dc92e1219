// Stand-in for DevExpress.LookAndFeel.LookAndFeelStyle (no registry serves DevExpress).
namespace DevExpress.LookAndFeel
{
    public enum LookAndFeelStyle
    {
        Flat = 0,
        UltraFlat = 1,
        Style3D = 2,
        Office2003 = 3,
        Skin = 4,
        WindowsXP = 5,
    }
}
