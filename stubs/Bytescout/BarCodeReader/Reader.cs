// Stand-in for the Bytescout barcode reader (no registry serves it): the members the parts call.
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using UglyToad.PdfPig;
using ZXing;
using ZXing.Common;

namespace Bytescout.BarCodeReader
{
    /// <summary>
    /// Finds barcodes of the selected types in an image, an image file or a PDF file (in the images
    /// its pages hold). Each read replaces <see cref="FoundBarcodes"/>.
    /// </summary>
    public class Reader
    {
        /// <summary>
        /// This stub only stores the registration name and key and never reads them again, whereas
        /// the Bytescout reader takes them as its license registration.
        /// </summary>
        public string RegistrationName { get; set; }

        public string RegistrationKey { get; set; }

        public BarcodeTypeSelector BarcodeTypesToFind { get; } = new BarcodeTypeSelector();

        public FoundBarcode[] FoundBarcodes { get; private set; } = new FoundBarcode[0];

        public FoundBarcode[] ReadFromFile(string fileName)
        {
            if (string.Equals(Path.GetExtension(fileName), ".pdf", System.StringComparison.OrdinalIgnoreCase))
            {
                var found = new List<FoundBarcode>();
                using (var document = PdfDocument.Open(fileName))
                {
                    foreach (var page in document.GetPages())
                    {
                        foreach (var image in page.GetImages())
                        {
                            if (!image.TryGetPng(out var png))
                            {
                                continue;
                            }

                            using (var stream = new MemoryStream(png))
                            using (var bitmap = new Bitmap(stream))
                            {
                                found.AddRange(this.Decode(bitmap));
                            }
                        }
                    }
                }

                return this.FoundBarcodes = found.ToArray();
            }

            using (var bitmap = new Bitmap(fileName))
            {
                return this.ReadFrom(bitmap);
            }
        }

        public FoundBarcode[] ReadFrom(Image image)
        {
            using (var bitmap = new Bitmap(image))
            {
                return this.FoundBarcodes = this.Decode(bitmap).ToArray();
            }
        }

        private IEnumerable<FoundBarcode> Decode(Bitmap bitmap)
        {
            var formats = new List<BarcodeFormat>();
            if (this.BarcodeTypesToFind.QRCode)
            {
                formats.Add(BarcodeFormat.QR_CODE);
            }

            if (this.BarcodeTypesToFind.EAN13)
            {
                formats.Add(BarcodeFormat.EAN_13);
            }

            if (formats.Count == 0)
            {
                return Enumerable.Empty<FoundBarcode>();
            }

            var reader = new BarcodeReader
            {
                AutoRotate = true,
                Options = new DecodingOptions { PossibleFormats = formats, TryHarder = true },
            };
            var results = reader.DecodeMultiple(bitmap);
            return results == null
                ? Enumerable.Empty<FoundBarcode>()
                : results.Select(r => new FoundBarcode(r.Text)).ToList();
        }
    }
}
