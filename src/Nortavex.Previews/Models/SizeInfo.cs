/*
 * Integer width and height, used for card minimum and image sizes.
 */
namespace Nortavex.Previews.Models
{
    public class SizeInfo
    {
        public int Width { get; set; }

        public int Height { get; set; }
    }
}
