// Stand-in for the ribbon's customization form options (DevExpress; no registry serves it). The
// stand-in ribbon offers no customization form, so the option is kept for the caller only.
using DevExpress.Utils;

namespace DevExpress.XtraBars.Ribbon
{
    public class RibbonCustomizationFormOptions
    {
        public bool AllowLinkCustomization { get; set; } = true;

        public bool AllowEditBarItemPopups { get; set; } = true;

        public bool AllowBarSubItems { get; set; } = true;
    }
}
