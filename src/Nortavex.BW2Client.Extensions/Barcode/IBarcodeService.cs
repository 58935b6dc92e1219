/*
 * Contract for decoding QR codes from a PDF file and EAN-13 codes from a bitmap, each returning
 * the decoded texts asynchronously.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;

namespace Nortavex.BW2Client.Extensions.Barcode
{
    public interface IBarcodeService
    {
        Task<IEnumerable<string>> DecodeQRCodesFromPdfFile(string fileName);
        Task<IEnumerable<string>> DecodeEan13CodesFromImage(Bitmap image);
    }
}
