// Stand-in for the Bytescout barcode reader (no registry serves it): the members the parts call.
namespace Bytescout.BarCodeReader
{
    /// <summary>
    /// The symbologies a <see cref="Reader"/> looks for; none is set at first.
    /// </summary>
    public class BarcodeTypeSelector
    {
        public bool QRCode { get; set; }

        public bool EAN13 { get; set; }
    }
}
