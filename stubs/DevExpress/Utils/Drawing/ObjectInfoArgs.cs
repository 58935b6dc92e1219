// Stand-in for DevExpress.Utils.Drawing.ObjectInfoArgs (no registry serves DevExpress): what a
// painter paints an element with: the graphics, the element's bounds and its state.
using System.Drawing;

namespace DevExpress.Utils.Drawing
{
    public class ObjectInfoArgs
    {
        public Graphics Graphics { get; set; }

        public Rectangle Bounds { get; set; }

        public ObjectState State { get; set; }
    }
}
