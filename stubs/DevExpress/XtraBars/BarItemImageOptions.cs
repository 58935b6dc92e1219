// Stand-in for DevExpress.XtraBars.BarItemImageOptions (no registry serves DevExpress): the
// images of a bar item; a ribbon button shows LargeImage (or Image) above its caption.
using System;
using System.Drawing;

namespace DevExpress.XtraBars
{
    public class BarItemImageOptions
    {
        private Image image;
        private Image largeImage;

        internal event EventHandler Changed;

        public Image Image
        {
            get => image;
            set
            {
                image = value;
                Changed?.Invoke(this, EventArgs.Empty);
            }
        }

        /// <summary>The name of a built-in image for the item.</summary>
        public DevExpress.Utils.DxImageUri ImageUri { get; } = new DevExpress.Utils.DxImageUri(string.Empty);

        public Image LargeImage
        {
            get => largeImage;
            set
            {
                largeImage = value;
                Changed?.Invoke(this, EventArgs.Empty);
            }
        }
    }
}
