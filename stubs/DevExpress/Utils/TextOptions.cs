// Stand-in for DevExpress.Utils.TextOptions (no registry serves DevExpress): how text is placed in
// its bounds.
namespace DevExpress.Utils
{
    /// <summary>
    /// Holds alignment, wrap and trimming choices and turns them into a GDI+ StringFormat, falling
    /// back to a second set for Default values.
    /// </summary>
    public class TextOptions
    {
        public HorzAlignment HAlignment { get; set; }

        public VertAlignment VAlignment { get; set; }

        public WordWrap WordWrap { get; set; }

        public Trimming Trimming { get; set; }

        /// <summary>Centred, one line, ellipsis at the end: used where an option is left Default.</summary>
        public static TextOptions DefaultOptionsCenteredWithEllipsis { get; } = new TextOptions
        {
            HAlignment = HorzAlignment.Center,
            VAlignment = VertAlignment.Center,
            WordWrap = WordWrap.NoWrap,
            Trimming = Trimming.EllipsisCharacter,
        };

        public System.Drawing.StringFormat GetStringFormat()
        {
            return GetStringFormat(null);
        }

        /// <summary>The GDI+ format of these options; options left Default take defaults' value.</summary>
        public System.Drawing.StringFormat GetStringFormat(TextOptions defaults)
        {
            var h = HAlignment == HorzAlignment.Default && defaults != null ? defaults.HAlignment : HAlignment;
            var v = VAlignment == VertAlignment.Default && defaults != null ? defaults.VAlignment : VAlignment;
            var wrap = WordWrap == WordWrap.Default && defaults != null ? defaults.WordWrap : WordWrap;
            var trim = Trimming == Trimming.Default && defaults != null ? defaults.Trimming : Trimming;
            var format = new System.Drawing.StringFormat();
            format.Alignment = h == HorzAlignment.Center ? System.Drawing.StringAlignment.Center
                : h == HorzAlignment.Far ? System.Drawing.StringAlignment.Far : System.Drawing.StringAlignment.Near;
            format.LineAlignment = v == VertAlignment.Center ? System.Drawing.StringAlignment.Center
                : v == VertAlignment.Bottom ? System.Drawing.StringAlignment.Far : System.Drawing.StringAlignment.Near;
            if (wrap == WordWrap.NoWrap)
            {
                format.FormatFlags |= System.Drawing.StringFormatFlags.NoWrap;
            }

            // A Trimming still Default after the fallback matches no case, so the new StringFormat
            // keeps its own trimming.
            switch (trim)
            {
                case Trimming.None: format.Trimming = System.Drawing.StringTrimming.None; break;
                case Trimming.Character: format.Trimming = System.Drawing.StringTrimming.Character; break;
                case Trimming.Word: format.Trimming = System.Drawing.StringTrimming.Word; break;
                case Trimming.EllipsisWord: format.Trimming = System.Drawing.StringTrimming.EllipsisWord; break;
                case Trimming.EllipsisPath: format.Trimming = System.Drawing.StringTrimming.EllipsisPath; break;
                case Trimming.EllipsisCharacter: format.Trimming = System.Drawing.StringTrimming.EllipsisCharacter; break;
            }

            return format;
        }
    }

    public enum VertAlignment
    {
        Default,
        Top,
        Center,
        Bottom,
    }

    public enum WordWrap
    {
        Default,
        Wrap,
        NoWrap,
    }
}
