/*
 * Loads pivot images once from a Portal's image store and hands them out through static getters,
 * so Initialize must run before any getter; until then each getter returns null. The ImageList is
 * filled by position, so the order of names in Initialize decides the index each image gets, while
 * the other images are kept as single bitmaps. All state is static and shared, and a second
 * Initialize call replaces every stored image with a freshly loaded one.
 */
using System.Drawing;
using System.Windows.Forms;
using OblaTec.BW2Browser;

namespace Nortavex.Controls.Pivot.Helpers
{
    public static class ImageHelper
    {
        private static ImageList imageList;

        private static Bitmap misPivotFieldListImage;

        private static Bitmap misPivotFilterShowImage;

        private static Bitmap misPivotShowAvailableImage;

        private static Bitmap misPivotIncrementalSearchImage;

        private static Bitmap misPivotRadioModeImage;
        
        private static Bitmap misPivotReverseFiltersImage;

        public static void Initialize(Portal portal)
        {
            imageList = new ImageList();
            // Each entry adds one image, so the list ends with 12 images: index 0 and indexes 3 to
            // 11 come from MisPivotMeasure, indexes 1 and 2 from MisPivotDimension; reordering or
            // shortening this array changes the image at each index.
            foreach (var name in new[] { "MisPivotMeasure", "MisPivotDimension", "MisPivotDimension", "MisPivotMeasure", "MisPivotMeasure", "MisPivotMeasure", "MisPivotMeasure", "MisPivotMeasure", "MisPivotMeasure", "MisPivotMeasure", "MisPivotMeasure", "MisPivotMeasure" })
            {
                imageList.Images.Add(portal.Images.GetImage(name));
            }

            misPivotFieldListImage = portal.Images.GetImage("MisPivotFieldList");
            misPivotFilterShowImage = portal.Images.GetImage("MisPivotFilterShow");
            misPivotShowAvailableImage = portal.Images.GetImage("MisPivotShowAvailable");
            misPivotIncrementalSearchImage = portal.Images.GetImage("MisPivotIncrementalSearch");
            misPivotRadioModeImage = portal.Images.GetImage("MisPivotRadioMode");
            misPivotReverseFiltersImage = portal.Images.GetImage("MisPivotReverseFilters");
        }

        public static ImageList GetImageList()
        {
            return imageList;
        }

        public static Bitmap GetMisPivotFieldListImage()
        {
            return misPivotFieldListImage;
        }

        public static Bitmap GetMisPivotFilterShowImage()
        {
            return misPivotFilterShowImage;
        }

        public static Bitmap GetMisPivotIncrementalSearchImage()
        {
            return misPivotIncrementalSearchImage;
        }

        public static Bitmap GetMisPivotRadioModeImage()
        {
            return misPivotRadioModeImage;
        }
        
        public static Bitmap GetMisPivotReverseFiltersImage()
        {
            return misPivotReverseFiltersImage;
        }

        public static Bitmap GetMisPivotShowAvailableImage()
        {
            return misPivotShowAvailableImage;
        }
    }
}
