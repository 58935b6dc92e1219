// Stand-in for DevExpress.LookAndFeel.LookAndFeelHelper (no registry serves DevExpress): tells the
// elements that use the default look and feel that it changed.
namespace DevExpress.LookAndFeel
{
    public static class LookAndFeelHelper
    {
        public static void ForceDefaultLookAndFeelChanged()
        {
            UserLookAndFeel.Default.OnStyleChanged();
        }
    }
}
