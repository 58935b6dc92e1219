// Stand-in for DevExpress.XtraLayout.OptionsItemText (no registry serves DevExpress): how a group
// lays out its items' captions.
namespace DevExpress.XtraLayout
{
    public class OptionsItemText
    {
        public int TextToControlDistance { get; set; } = 5;
    }
}
