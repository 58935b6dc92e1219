// Stand-in for DevExpress.Utils.ImageCollection (no registry serves DevExpress): an ordered list
// of images that controls pick by index.
using System.Collections.Generic;
using System.Drawing;

namespace DevExpress.Utils
{
    public class ImageCollection
    {
        public List<Image> Images { get; } = new List<Image>();

        public void Clear()
        {
            Images.Clear();
        }

        public void AddImage(Image image)
        {
            Images.Add(image);
        }
    }
}
