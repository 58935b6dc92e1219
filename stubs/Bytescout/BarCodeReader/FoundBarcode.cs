// Stand-in for the Bytescout barcode reader (no registry serves it): the members the parts call.
namespace Bytescout.BarCodeReader
{
    /// <summary>
    /// One barcode a <see cref="Reader"/> found.
    /// </summary>
    public class FoundBarcode
    {
        internal FoundBarcode(string value)
        {
            this.Value = value;
        }

        /// <summary>
        /// The decoded text.
        /// </summary>
        public string Value { get; }
    }
}
