/*
 * Pairs a format type name with a format string.
 */
namespace Nortavex.Previews.Models
{
    public class DisplayFormatInfo
    {
        public string FormatTypeName { get; set; }

        public string FormatString { get; set; }
    }
}
