// Stand-in for GrapeCity ActiveReports (no registry serves it): sections and controls of a
// section report, written from the callers in part 016. Called members only. Positions and
// sizes are in inches; the properties hold the layout that the designer edits and the run loop
// lays out.
using System;
using System.Collections.Generic;
using System.Drawing;
using GrapeCity.ActiveReports.Drawing;

namespace GrapeCity.ActiveReports.Controls
{
    [Flags]
    public enum CornersRadius { None = 0, TopLeft = 1, TopRight = 2, BottomLeft = 4, BottomRight = 8, All = 15 }
}

namespace GrapeCity.ActiveReports.SectionReportModel
{
    public enum NewPage { None, Before, After, BeforeAfter }
    public enum NewColumn { None, Before, After, BeforeAfter }
    public enum LineStyle { Solid, Dash, Dot, DashDot, DashDotDot, Transparent }
    public enum SizeModes { Clip, Stretch, Zoom }
    public enum PictureAlignment { TopLeft, TopRight, Center, BottomLeft, BottomRight }
    public enum ImageTypes { Bitmap, Emf }
    public enum ShapeType { Rectangle, Ellipse, RoundRect }
    public enum TextJustify { Auto, Distribute, DistributeAllLines }
    public enum SummaryFunc { Sum, Avg, Count, Min, Max, Var, VarP, StdDev, StdDevP, DSum, DAvg, DCount, DVar, DVarP, DStdDev, DStdDevP }
    public enum SummaryType { None, GrandTotal, SubTotal, PageTotal, PageCount }
    public enum SummaryRunning { None, Group, All }
    public enum GroupKeepTogether { None, FirstDetail, All }
    public enum RepeatStyle { None, OnPage, OnColumn, All, OnPageIncludeNoDetail }
    public enum ColumnDirection { DownAcross, AcrossDown }
    public enum BarCodeDirection { LeftToRight, RightToLeft, TopToBottom, BottomToTop }
    public enum BarCodeCaptionPosition { None, Above, Below }
    public enum QRCodeMask { Auto, Mask000, Mask001, Mask010, Mask011, Mask100, Mask101, Mask110, Mask111 }
    public enum QRCodeErrorLevel { L, M, Q, H }
    public enum BarCodeStyle
    {
        None, Ansi39, Ansi39x, Code_2_of_5, Code25intlv, Code25mat, Code39, Code39x, Code_128_A,
        Code_128_B, Code_128_C, Code_128_Auto, Code_93, Code_93x, MSI, PostNet, Codabar, EAN_8,
        EAN_13, UPC_A, UPC_E0, UPC_E1, RM4SCC, UCCEAN128, QRCode, Code49, JapanesePostal, PDF417,
        EAN128FNC1, RSS14, RSS14Truncated, RSS14Stacked, RSS14StackedOmnidirectional, RSS14Expanded,
        RSS14ExpandedStacked
    }

    /// <summary>A named text style of the report's style sheet.</summary>
    public class Style
    {
        public string Name { get; set; }

        /// <summary>CSS declarations, e.g. "font-weight: bold; text-align: center".</summary>
        public string Value { get; set; }

        /// <summary>The text-align declaration; null when the style sets none.</summary>
        public TextAlignment? Alignment
        {
            get
            {
                switch (Declaration("text-align"))
                {
                    case "left": return TextAlignment.Left;
                    case "center": return TextAlignment.Center;
                    case "right": return TextAlignment.Right;
                    case "justify": return TextAlignment.Justify;
                    default: return null;
                }
            }
        }

        public bool FontBold => Declaration("font-weight") == "bold";
        public bool FontItalic => Declaration("font-style") == "italic";
        public bool FontUnderline => (Declaration("text-decoration") ?? "").Contains("underline");

        private string Declaration(string property)
        {
            foreach (var declaration in (Value ?? "").Split(';'))
            {
                var parts = declaration.Split(new[] { ':' }, 2);
                if (parts.Length == 2 && string.Equals(parts[0].Trim(), property, StringComparison.OrdinalIgnoreCase))
                {
                    return parts[1].Trim().ToLowerInvariant();
                }
            }

            return null;
        }
    }

    public class StyleSheet : List<Style>
    {
        public Style this[string name] => Find(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>A report control placed in a section.</summary>
    public abstract class ARControl
    {
        public string Name { get; set; }
        public object Tag { get; set; }
        public bool Visible { get; set; } = true;
        public float Left { get; set; }
        public float Top { get; set; }
        public float Width { get; set; }
        public float Height { get; set; }
        public string DataField { get; set; }
        public Section Parent { get; internal set; }
        public PointF Location { get => new PointF(Left, Top); set { Left = value.X; Top = value.Y; } }
        public SizeF Size { get => new SizeF(Width, Height); set { Width = value.Width; Height = value.Height; } }

        public void SetBounds(float left, float top, float width, float height)
        {
            Left = left; Top = top; Width = width; Height = height;
        }

        public void SetBounds(RectangleF bounds) => SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height);

        /// <summary>Moves the control to the end of its section's list, which is drawn last.</summary>
        public void BringToFront()
        {
            if (Parent == null) return;
            Parent.Controls.Remove(this);
            Parent.Controls.Add(this);
        }
    }

    /// <summary>Common members of the text controls (Label, TextBox, ReportInfo, CheckBox).</summary>
    public abstract class TextControlBase : ARControl
    {
        public string Text { get; set; }
        public Font Font { get; set; } = new Font(FontFamily.GenericSansSerif, 10f);
        public Color BackColor { get; set; } = Color.Transparent;
        public Color ForeColor { get; set; } = Color.Black;
        public string ClassName { get; set; } = "Normal";
        public string Style { get; set; }
        public bool WordWrap { get; set; } = true;
        public bool MultiLine { get; set; }
        public TextAlignment Alignment { get; set; }
        public VerticalTextAlignment VerticalAlignment { get; set; }
    }

    public class Label : TextControlBase
    {
        public object Value { get => Text; set => Text = value?.ToString(); }
        public string HyperLink { get; set; }
        public int Angle { get; set; }
        public float CharacterSpacing { get; set; }
        public float LineSpacing { get; set; }
        public TextJustify TextJustify { get; set; }
        public PaddingEx Padding { get; set; }
    }

    public class TextBox : TextControlBase
    {
        public object Value { get; set; }
        public string OutputFormat { get; set; }
        public string HyperLink { get; set; }
        public bool CanGrow { get; set; } = true;
        public bool CanShrink { get; set; }
        public float CharacterSpacing { get; set; }
        public float LineSpacing { get; set; }
        public TextJustify TextJustify { get; set; }
        public string DistinctField { get; set; }
        /// <summary>
        /// The summary settings are only stored: SummaryGroup, SummaryFunc, SummaryType,
        /// SummaryRunning and DistinctField. A bound text box shows the field's value for the
        /// current record, whereas ActiveReports shows the running or group total that these
        /// settings ask for.
        /// </summary>
        public string SummaryGroup { get; set; }
        public SummaryFunc SummaryFunc { get; set; }
        public SummaryType SummaryType { get; set; }
        public SummaryRunning SummaryRunning { get; set; }
        public PaddingEx Padding { get; set; }
    }

    /// <summary>
    /// ReportInfo draws nothing in this stub, and FormatString is never applied, because the run
    /// loop takes text only from labels, text boxes, check boxes and rich text boxes. ActiveReports
    /// fills it with values such as page numbers.
    /// </summary>
    public class ReportInfo : TextControlBase
    {
        public string FormatString { get; set; }
        public bool CanGrow { get; set; } = true;
        public bool CanShrink { get; set; }
        public string SummaryGroup { get; set; }
        public SummaryRunning SummaryRunning { get; set; }
    }

    public class CheckBox : TextControlBase
    {
        public bool Checked { get; set; }
        public ContentAlignment CheckAlignment { get; set; } = ContentAlignment.MiddleLeft;
        public PaddingEx Padding { get; set; }
    }

    public class RichTextBox : ARControl
    {
        public string Html { get; set; }
        public string RTF { get; set; }
        public string Text { get; set; }
        public Color BackColor { get; set; } = Color.Transparent;
        public bool AutoReplaceFields { get; set; }
        public int BulletIndent { get; set; }
        public bool CanGrow { get; set; } = true;
        public bool CanShrink { get; set; }
        public int MaxLength { get; set; }
        public bool Multiline { get; set; } = true;
    }

    /// <summary>
    /// Pictures, OLE objects, lines, shapes, cross-section lines and boxes, barcodes and charts
    /// keep their settings but leave no mark on a page in this stub. Its run loop records only
    /// text, while ActiveReports renders them.
    /// </summary>
    public class Picture : ARControl
    {
        private Image image;
        public Image Image { get => image; set => image = value; }
        public void ResetImage() => image = null;
        public Color BackColor { get; set; } = Color.Transparent;
        public string Description { get; set; }
        public string Title { get; set; }
        public string HyperLink { get; set; }
        public Color LineColor { get; set; } = Color.Black;
        public LineStyle LineStyle { get; set; } = LineStyle.Transparent;
        public float LineWeight { get; set; } = 1;
        public PictureAlignment PictureAlignment { get; set; } = PictureAlignment.Center;
        public SizeModes SizeMode { get; set; }
    }

    public class OleObject : ARControl
    {
        public string Class { get; set; }
        public Color BackColor { get; set; } = Color.Transparent;
        public string HyperLink { get; set; }
        public PictureAlignment PictureAlignment { get; set; } = PictureAlignment.Center;
        public SizeModes SizeMode { get; set; }
    }

    public class Line : ARControl
    {
        public float X1 { get; set; }
        public float Y1 { get; set; }
        public float X2 { get; set; }
        public float Y2 { get; set; }
        public float LineWeight { get; set; } = 1;
        public Color LineColor { get; set; } = Color.Black;
        public LineStyle LineStyle { get; set; }
        public bool AnchorBottom { get; set; }
    }

    public class Shape : ARControl
    {
        public ShapeType Style { get; set; }
        public Color LineColor { get; set; } = Color.Black;
        public float LineWeight { get; set; } = 1;
        public LineStyle LineStyle { get; set; }
        public Color BackColor { get; set; } = Color.Transparent;
        public GrapeCity.ActiveReports.Controls.CornersRadius RoundingRadius { get; set; }
    }

    /// <summary>A line or box that runs from a header section (Start) to its footer (End).</summary>
    public class CrossSectionLine : ARControl
    {
        /// <summary>Where the line starts in the header section and ends in the footer section.</summary>
        public PointF Start { get; set; }
        public PointF End { get; set; }
        public Color LineColor { get; set; } = Color.Black;
        public LineStyle LineStyle { get; set; }
        public float LineWeight { get; set; } = 1;
    }

    /// <summary>A box beside the line, not a kind of it: the designer opens each in its own editor.</summary>
    public class CrossSectionBox : ARControl
    {
        public PointF Start { get; set; }
        public PointF End { get; set; }
        public Color LineColor { get; set; } = Color.Black;
        public LineStyle LineStyle { get; set; }
        public float LineWeight { get; set; } = 1;
        public GrapeCity.ActiveReports.Controls.CornersRadius Radius { get; set; }
    }

    /// <summary>
    /// A page break does nothing in this stub, and Enabled is never read. ActiveReports starts a
    /// new page where an enabled PageBreak sits.
    /// </summary>
    public class PageBreak : ARControl { public bool Enabled { get; set; } = true; }

    /// <summary>
    /// A subreport is neither run nor drawn in this stub. ActiveReports runs the inner report and
    /// prints it inside the section.
    /// </summary>
    public class SubReport : ARControl
    {
        public SectionReport Report { get; set; }
        public string ReportName { get; set; }
        public bool CanGrow { get; set; } = true;
        public bool CanShrink { get; set; }
    }

    public enum QRCodeModel { Model1 = 1, Model2 = 2 }

    public enum PDF417Type { Normal = 0, Simple = 1 }

    public class QRCodeOptions
    {
        public QRCodeModel Model { get; set; } = QRCodeModel.Model2;
        public int Version { get; set; } = -1;
        public QRCodeMask Mask { get; set; }
        public QRCodeErrorLevel ErrorLevel { get; set; } = QRCodeErrorLevel.M;
        public bool Connection { get; set; }
        public int ConnectionNumber { get; set; }
        public bool Invoice { get; set; }
    }

    public class Pdf417Options
    {
        public int Column { get; set; } = -1;
        public int Row { get; set; } = -1;
        public int ErrorLevel { get; set; } = -1;
        public PDF417Type Type { get; set; }
    }

    public class Code49Options { public int Group { get; set; } public bool Grouping { get; set; } }
    public class Code128Options { public bool BarAdjust { get; set; } = true; public int Dpi { get; set; } = 96; public float ModuleSize { get; set; } = 12; }
    public class RssExpandedStackedOptions { public int RowCount { get; set; } = 2; }

    public class Barcode : ARControl
    {
        public string Text { get; set; }
        public BarCodeStyle Style { get; set; } = BarCodeStyle.Code39;
        public BarCodeDirection Direction { get; set; }
        public BarCodeCaptionPosition CaptionPosition { get; set; }
        public StringAlignment Alignment { get; set; }
        public bool AutoSize { get; set; } = true;
        public bool CheckSumEnabled { get; set; } = true;
        public float BarWidth { get; set; } = 1;
        public Font Font { get; set; } = new Font(FontFamily.GenericSansSerif, 8f);
        public Color BackColor { get; set; } = Color.White;
        public Color ForeColor { get; set; } = Color.Black;
        public QRCodeOptions QRCode { get; } = new QRCodeOptions();
        public Pdf417Options PDF417 { get; } = new Pdf417Options();
        public Code49Options Code49 { get; } = new Code49Options();
        public Code128Options Code128 { get; } = new Code128Options();
        public RssExpandedStackedOptions RssExpandedStacked { get; } = new RssExpandedStackedOptions();
    }

    public class ChartControl : ARControl
    {
        public bool AutoRefresh { get; set; }
        public bool BlackAndWhiteMode { get; set; }
        public ImageTypes ImageType { get; set; }
    }

    /// <summary>Control collection of a section; sets each control's parent.</summary>
    public class ControlCollection : List<ARControl>
    {
        private readonly Section owner;
        internal ControlCollection(Section owner) { this.owner = owner; }
        public new void Add(ARControl control) { control.Parent = owner; base.Add(control); }
        public ARControl this[string name] => Find(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>The report's sections; the callers look a section up by its name (null when there is none).</summary>
    public class SectionCollection : List<Section>
    {
        public Section this[string name] => Find(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>A band of the report; raises Format, BeforePrint and AfterPrint each time it is laid out.</summary>
    public abstract class Section
    {
        /// <summary>
        /// Labels added here only pile up in this list, which is never cleared between runs.
        /// ActiveReports turns bookmarks into table-of-contents entries of the document.
        /// </summary>
        private readonly List<string> bookmarks = new List<string>();
        protected Section() { Controls = new ControlCollection(this); }
        public string Name { get; set; }
        public object Tag { get; set; }
        public bool Visible { get; set; } = true;
        public float Height { get; set; }
        public bool CanGrow { get; set; } = true;
        public bool CanShrink { get; set; }
        public Color BackColor { get; set; } = Color.Transparent;
        /// <summary>
        /// NewPage, CanGrow, CanShrink and the KeepTogether flags are kept but ignored by this
        /// stub's run loop. That loop starts a new page only when a section's fixed Height no
        /// longer fits, whereas ActiveReports honours these settings.
        /// </summary>
        public NewPage NewPage { get; set; }
        public ControlCollection Controls { get; }
        public IReadOnlyList<string> Bookmarks => bookmarks;
        public abstract GrapeCity.ActiveReports.Document.Section.SectionType Type { get; }

        /// <summary>Adds an entry for the table of contents at the section's current position.</summary>
        public void AddBookmark(string label) => bookmarks.Add(label);

        public event EventHandler Format;
        public event EventHandler BeforePrint;
        public event EventHandler AfterPrint;

        internal void RaiseFormat() => Format?.Invoke(this, EventArgs.Empty);
        internal void RaiseBeforePrint() => BeforePrint?.Invoke(this, EventArgs.Empty);
        internal void RaiseAfterPrint() => AfterPrint?.Invoke(this, EventArgs.Empty);
    }

    public class ReportHeader : Section { public override GrapeCity.ActiveReports.Document.Section.SectionType Type => GrapeCity.ActiveReports.Document.Section.SectionType.ReportHeader; }
    public class ReportFooter : Section
    {
        public bool KeepTogether { get; set; }
        public bool PrintAtBottom { get; set; }
        public override GrapeCity.ActiveReports.Document.Section.SectionType Type => GrapeCity.ActiveReports.Document.Section.SectionType.ReportFooter;
    }
    public class PageHeader : Section { public override GrapeCity.ActiveReports.Document.Section.SectionType Type => GrapeCity.ActiveReports.Document.Section.SectionType.PageHeader; }
    public class PageFooter : Section { public override GrapeCity.ActiveReports.Document.Section.SectionType Type => GrapeCity.ActiveReports.Document.Section.SectionType.PageFooter; }
    public class Detail : Section
    {
        /// <summary>
        /// The column settings are ignored here, so every detail goes in one column. ActiveReports
        /// splits the detail into ColumnCount columns.
        /// </summary>
        public int ColumnCount { get; set; } = 1;
        public ColumnDirection ColumnDirection { get; set; }
        public float ColumnSpacing { get; set; }
        public bool KeepTogether { get; set; }
        public NewColumn NewColumn { get; set; }
        public bool RepeatToFill { get; set; }
        public override GrapeCity.ActiveReports.Document.Section.SectionType Type => GrapeCity.ActiveReports.Document.Section.SectionType.Detail;
    }
    public class GroupHeader : Section
    {
        /// <summary>
        /// This stub lays the group header and footer once per fetched record and never reads
        /// DataField. ActiveReports starts a new group only when this field's value changes.
        /// </summary>
        public string DataField { get; set; }
        public bool ColumnLayout { get; set; } = true;
        public GroupKeepTogether GroupKeepTogether { get; set; }
        public bool KeepTogether { get; set; }
        public NewColumn NewColumn { get; set; }
        public RepeatStyle RepeatStyle { get; set; }
        public bool UnderlayNext { get; set; }
        public override GrapeCity.ActiveReports.Document.Section.SectionType Type => GrapeCity.ActiveReports.Document.Section.SectionType.GroupHeader;
    }
    public class GroupFooter : Section
    {
        public bool ColumnLayout { get; set; } = true;
        public bool KeepTogether { get; set; }
        public NewColumn NewColumn { get; set; }
        public bool PrintAtBottom { get; set; }
        public override GrapeCity.ActiveReports.Document.Section.SectionType Type => GrapeCity.ActiveReports.Document.Section.SectionType.GroupFooter;
    }
}

namespace GrapeCity.ActiveReports.Document.Section
{
    public enum SectionType { ReportHeader, ReportFooter, PageHeader, PageFooter, GroupHeader, GroupFooter, Detail }
}
