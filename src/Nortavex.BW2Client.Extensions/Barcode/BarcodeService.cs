/*
 * Decodes barcodes with a Bytescout Reader on a thread-pool thread: QR codes from a PDF file and
 * EAN-13 codes from a bitmap. Each call builds its own Reader and enables only the symbology it
 * looks for. QR values are cleaned by trimming byte order marks, stripping a UTF-8 ECI indicator
 * and trimming again.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using Bytescout.BarCodeReader;

namespace Nortavex.BW2Client.Extensions.Barcode
{
    public class BarcodeService : IBarcodeService
    {
        private static readonly char[] Utf8Bom = {'\uFEFF'};
        private const string EciPrefix = "]Q2";
        private const string EciIndicatorUtf8 = "]Q2\\000026";

        public async Task<IEnumerable<string>> DecodeQRCodesFromPdfFile(string fileName)
        {
            return await Task.Run(() =>
            {
                var reader = GetReader();
                reader.BarcodeTypesToFind.QRCode = true;
                reader.ReadFromFile(fileName);

                // Select is lazy, so the cleaning, and any exception it throws, happens when the
                // caller enumerates the result, not inside Task.Run. Trimming before and after ECI
                // removal drops a mark in front of the indicator and one left behind it.
                return reader.FoundBarcodes.Select(i => RemoveUtf8ByteOrderMark(RemoveExtendedChannelInterpretation(RemoveUtf8ByteOrderMark(i.Value))));
            });
        }

        public async Task<IEnumerable<string>> DecodeEan13CodesFromImage(Bitmap image)
        {
            return await Task.Run(() =>
            {
                var reader = GetReader();
                reader.BarcodeTypesToFind.EAN13 = true;
                reader.ReadFrom(image);
                return reader.FoundBarcodes.Select(i => i.Value);
            });
        }

        /// <summary>
        /// Leaves empty values and values not starting with ]Q2 untouched; for ]Q2\000026Hello it
        /// returns Hello. Replace removes every occurrence of the indicator, not only the leading
        /// one.
        /// </summary>
        private string RemoveExtendedChannelInterpretation(string source)
        {
            if (string.IsNullOrEmpty(source))
            {
                return source;
            }

            if (!source.StartsWith(EciPrefix))
            {
                return source;
            }

            if (source.StartsWith(EciIndicatorUtf8))
            {
                return source.Replace(EciIndicatorUtf8, string.Empty);
            }

            // Any other ECI value is rejected, quoting at most its first 10 characters.
            var ex = new LocalizableException("WrongEncodingECI", "Unsupported encoding. Extended Channel Interpretation: [{eciValue}]");
            ex.LocalizableMessage.SetString("eciValue", source.Substring(0, Math.Min(10, source.Length)));

            throw ex;
        }

        private string RemoveUtf8ByteOrderMark(string source)
        {
            if (string.IsNullOrEmpty(source))
            {
                return source;
            }

            return source.Trim(Utf8Bom);
        }

        private Reader GetReader()
        {
            return new Reader
            {
                RegistrationName = "YOUR_REGISTRATION_NAME",
                RegistrationKey = "YOUR_REGISTRATION_KEY"
            };
        }
    }
}
