/*
 * Checks the picture resizing service through both its bitmap overload and its byte array
 * overload.
 */
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using Nortavex.BW2Client.Extensions.Tools;
using OblaTec.BW2Browser.Tools;
using Xunit;

namespace Nortavex.BW2Client.Extensions.Tests
{
    public class PictureResizingServiceTests
    {
        [Fact]
        public void ShrinkLeavesASmallerPictureAsItIs()
        {
            using (var bitmap = new Bitmap(20, 10))
            {
                // A 20 by 10 picture already fits within 40 by 40, so shrinking returns the very
                // same instance.
                Assert.Same(bitmap, new PictureResizingService().Resize(bitmap, 40, 40, PictureResizingMode.ShrinkToTarget));
            }
        }

        [Fact]
        public void ResizedPictureHasTheRequestedSizeAndFormat()
        {
            byte[] jpeg;
            using (var bitmap = new Bitmap(80, 40))
            using (var stream = new MemoryStream())
            {
                bitmap.Save(stream, ImageFormat.Jpeg);
                jpeg = stream.ToArray();
            }

            // Resizing to target gives exactly 32 by 32 even from an 80 by 40 source, so the
            // aspect ratio is not kept, and the bytes are re-encoded as PNG.
            var png = new PictureResizingService().Resize(jpeg, 32, 32, PictureResizingMode.ResizeToTarget, ImageFormatMode.ConvertToPng);

            using (var result = new Bitmap(new MemoryStream(png)))
            {
                Assert.Equal(new Size(32, 32), result.Size);
                Assert.Equal(ImageFormat.Png, result.RawFormat);
            }
        }
    }
}
