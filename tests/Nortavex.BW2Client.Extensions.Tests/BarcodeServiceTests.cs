/*
 * Checks the barcode service against codes drawn with ZXing: an EAN-13 read from a bitmap, and QR
 * codes read from a PDF page or a PNG file. Each decoding call returns a task whose Result is read
 * synchronously, and temporary files are deleted in finally blocks.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using Nortavex.BW2Client.Extensions.Barcode;
using Xunit;
using ZXing;
using ZXing.Common;

namespace Nortavex.BW2Client.Extensions.Tests
{
    public class BarcodeServiceTests
    {
        private static Bitmap Draw(BarcodeFormat format, string text)
        {
            // Every test code is drawn at 300 by 300 pixels with a 10 pixel margin.
            var writer = new BarcodeWriter { Format = format, Options = new EncodingOptions { Width = 300, Height = 300, Margin = 10 } };
            return writer.Write(text);
        }

        private static string SaveQrCode(string text)
        {
            var file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".png");
            using (var bitmap = Draw(BarcodeFormat.QR_CODE, text))
            {
                bitmap.Save(file);
            }

            return file;
        }

        [Fact]
        public void ReadsTheEan13CodeOfAnImage()
        {
            using (var image = Draw(BarcodeFormat.EAN_13, "4006381333931"))
            {
                var codes = new BarcodeService().DecodeEan13CodesFromImage(image).Result;

                Assert.Equal(new[] { "4006381333931" }, codes);
            }
        }

        [Fact]
        public void ReadsTheQrCodeOfAPdfPage()
        {
            var file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".pdf");
            try
            {
                byte[] png;
                using (var bitmap = Draw(BarcodeFormat.QR_CODE, "SPC\r\n0200"))
                using (var stream = new MemoryStream())
                {
                    // Saved as PNG bytes because AddPng takes encoded PNG data.
                    bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
                    png = stream.ToArray();
                }

                var builder = new UglyToad.PdfPig.Writer.PdfDocumentBuilder();
                var page = builder.AddPage(UglyToad.PdfPig.Content.PageSize.A4);
                // The rectangle spans 300 by 300 points, the same size as the drawn bitmap.
                page.AddPng(png, new UglyToad.PdfPig.Core.PdfRectangle(100, 400, 400, 700));
                File.WriteAllBytes(file, builder.Build());

                var codes = new BarcodeService().DecodeQRCodesFromPdfFile(file).Result;

                Assert.Equal(new[] { "SPC\r\n0200" }, codes);
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void QrCodeLosesItsUtf8ChannelIndicator()
        {
            // A PNG file, not a PDF, is handed to the PDF decoding method here, and the prefix
            // before SPC is expected to be gone from the decoded text.
            var file = SaveQrCode("]Q2\\000026SPC\r\n0200\r\n1");
            try
            {
                var codes = new BarcodeService().DecodeQRCodesFromPdfFile(file).Result.ToList();

                Assert.Equal(new[] { "SPC\r\n0200\r\n1" }, codes);
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void QrCodeWithAnotherChannelIsRefused()
        {
            var file = SaveQrCode("]Q2\\000003SPC");
            try
            {
                var codes = new BarcodeService().DecodeQRCodesFromPdfFile(file).Result;

                // Reading Result does not throw; the exception surfaces only when the result is
                // enumerated by ToList.
                Assert.Throws<LocalizableException>(() => codes.ToList());
            }
            finally
            {
                File.Delete(file);
            }
        }
    }
}
