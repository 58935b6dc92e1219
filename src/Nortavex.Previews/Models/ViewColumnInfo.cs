/*
 * Column description for list views with a field, caption key and picture, display format, font
 * style, a cache format string, hidden and hyperlink flags, and nullable width limits.
 */
namespace Nortavex.Previews.Models
{
    public class ViewColumnInfo
    {
        public string FieldName { get; set; }

        public string CaptionKey { get; set; }

        public string CaptionPictureName { get; set; }

        public DisplayFormatInfo DisplayFormat { get; set; }

        public string FontStyleName { get; set; }

        public string CacheFormatInfo { get; set; }

        public bool IsHidden { get; set; }

        public int? Width { get; set; }

        public int? MinWidth { get; set; }

        public int? MaxWidth { get; set; }

        public bool IsHyperLink { get; set; }
    }
}
