// Stand-in for DevExpress.XtraEditors.TileItemElement (no registry serves DevExpress): a text and
// an image shown on a tile.
using System.Drawing;

namespace DevExpress.XtraEditors
{
    public class TileItemElement
    {
        public string Text { get; set; }

        public Image Image
        {
            get => ImageOptions.Image;
            set => ImageOptions.Image = value;
        }

        public TileItemElementImageOptions ImageOptions { get; } = new TileItemElementImageOptions();
    }

    public class TileItemElementImageOptions
    {
        public Image Image { get; set; }
    }
}
