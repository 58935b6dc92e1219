// Stand-in for DevExpress.Utils.Menu.DXMenuItemImageOptions (no registry serves DevExpress): the
// image of a menu entry. The stand-in menus show Image; ImageUri and SvgImage name images from
// the vendor's image gallery, which the stand-in does not have.
using System.Drawing;

namespace DevExpress.Utils.Menu
{
    public class DXMenuItemImageOptions
    {
        public Image Image { get; set; }

        /// <summary>The larger picture; the stand-in menus show Image.</summary>
        public Image LargeImage { get; set; }

        public string ImageUri { get; set; }

        public object SvgImage { get; set; }
    }
}
