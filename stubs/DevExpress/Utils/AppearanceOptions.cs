// Stand-in for DevExpress.Utils.AppearanceOptions (no registry serves DevExpress): which colours of
// an AppearanceObject are in use.
namespace DevExpress.Utils
{
    public class AppearanceOptions
    {
        public bool UseBackColor { get; set; }

        public bool UseBorderColor { get; set; }

        public bool UseForeColor { get; set; }

        public bool UseFont { get; set; }

        public bool UseTextOptions { get; set; }

        public bool UseImage { get; set; }
    }
}
