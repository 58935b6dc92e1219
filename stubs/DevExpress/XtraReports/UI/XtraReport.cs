// Stand-in for DevExpress.XtraReports.UI (no registry serves DevExpress): a report of bands
// (top margin, detail, bottom margin) holding labels, lines and shapes at fixed places, in
// pixels. It prints through a PrintDocument: the detail band's controls are laid out on as many
// pages as their places need, each page between the margin bands. ReportPrintTool shows it in a
// print preview form.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Drawing.Printing;
using DevExpress.XtraPrinting;
using DevExpress.XtraPrinting.Preview;
using DevExpress.XtraPrinting.Shape;

namespace DevExpress.XtraReports.UI
{
    public class XtraReport : Component, ISupportInitialize
    {
        public XtraReport()
        {
            Bands = new BandCollection();
        }

        public BandCollection Bands { get; }

        public DXPaperKind PaperKind { get; set; } = DXPaperKind.A4;

        public bool Landscape { get; set; }

        public ReportUnit ReportUnit { get; set; }

        public float Dpi { get; set; } = 96;

        public Font Font { get; set; } = SystemFonts.DefaultFont;

        public Margins Margins { get; set; } = new Margins(100, 100, 100, 100);

        /// <summary>The report layout version the report was made for.</summary>
        public string Version { get; set; }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        internal PrintDocument Document { get; private set; }

        private float pageHeight = 1;

        /// <summary>The page (from 0) of the first detail label that holds the text, or -1.</summary>
        internal int FindPage(string text)
        {
            var label = Bands.OfType<DetailBand>().SelectMany(b => b.Controls).OfType<XRLabel>()
                .FirstOrDefault(l => l.Text != null && l.Text.IndexOf(text, StringComparison.CurrentCultureIgnoreCase) >= 0);
            return label == null ? -1 : (int)(label.LocationF.Y / pageHeight);
        }

        /// <summary>Makes the printable document of the report again.</summary>
        public void CreateDocument()
        {
            var document = Document ?? (Document = new PrintDocument());
            document.DefaultPageSettings.Landscape = Landscape;
            document.DefaultPageSettings.Margins = Margins;
            var size = PaperKind == DXPaperKind.A3 ? new Size(1169, 1654) : PaperKind == DXPaperKind.A5 ? new Size(583, 827) : PaperKind == DXPaperKind.Letter ? new Size(850, 1100) : new Size(827, 1169);
            document.DefaultPageSettings.PaperSize = new PaperSize(PaperKind.ToString(), size.Width, size.Height);
            var page = 0;
            document.BeginPrint -= OnBeginPrint;
            document.PrintPage -= OnPrintPage;
            document.BeginPrint += OnBeginPrint;
            document.PrintPage += OnPrintPage;

            void OnBeginPrint(object s, PrintEventArgs e) => page = 0;

            void OnPrintPage(object s, PrintPageEventArgs e)
            {
                // Report units are pixels at Dpi; the printer draws in hundredths of an inch.
                var scale = 100f / Math.Max(1f, Dpi);
                e.Graphics.TranslateTransform(e.MarginBounds.Left, e.MarginBounds.Top);
                e.Graphics.ScaleTransform(scale, scale);
                var top = Bands.OfType<TopMarginBand>().FirstOrDefault();
                var bottom = Bands.OfType<BottomMarginBand>().FirstOrDefault();
                var detail = Bands.OfType<DetailBand>().FirstOrDefault();
                pageHeight = Math.Max(1, e.MarginBounds.Height / scale - (top?.HeightF ?? 0) - (bottom?.HeightF ?? 0));
                top?.Draw(e.Graphics, 0, 0, float.MaxValue, Font);
                var y = top?.HeightF ?? 0;
                var more = false;
                if (detail != null)
                {
                    var from = page * pageHeight;
                    detail.Draw(e.Graphics, y - from, from, from + pageHeight, Font);
                    more = detail.Controls.Any(c => c.LocationF.Y + c.SizeF.Height > from + pageHeight);
                }

                bottom?.Draw(e.Graphics, y + pageHeight, 0, float.MaxValue, Font);
                page++;
                e.HasMorePages = more;
            }
        }
    }

    public enum ReportUnit
    {
        HundredthsOfAnInch,
        TenthsOfAMillimeter,
        Pixels,
    }

    public class BandCollection : Collection<Band>
    {
    }

    public abstract class Band
    {
        public string Name { get; set; }

        public float HeightF { get; set; }

        public int Height
        {
            get => (int)HeightF;
            set => HeightF = value;
        }

        public XRControlCollection Controls { get; }

        protected Band()
        {
            Controls = new XRControlCollection(this);
        }

        /// <summary>Draws the controls whose top lies in [from, to), moved by offset.</summary>
        internal void Draw(Graphics graphics, float offset, float from, float to, Font font)
        {
            foreach (var control in Controls.Where(c => c.Visible && c.LocationF.Y >= from && c.LocationF.Y < to))
            {
                control.Draw(graphics, offset, font);
            }
        }
    }

    public class TopMarginBand : Band
    {
    }

    public class BottomMarginBand : Band
    {
    }

    public class DetailBand : Band
    {
    }

    /// <summary>The controls of a band, drawn in order (the last on top).</summary>
    public class XRControlCollection : List<XRControl>
    {
        internal XRControlCollection(Band band)
        {
            Band = band;
        }

        internal Band Band { get; }

        public new void Add(XRControl control)
        {
            base.Add(control);
            control.Parent = Band;
        }

        public new void AddRange(IEnumerable<XRControl> controls)
        {
            foreach (var control in controls)
            {
                Add(control);
            }
        }
    }

    public abstract class XRControl
    {
        public object Tag { get; set; }

        internal Band Parent { get; set; }

        public Size Size
        {
            get => Size.Round(SizeF);
            set => SizeF = value;
        }

        public int Width
        {
            get => (int)WidthF;
            set => WidthF = value;
        }

        /// <summary>Draws the control over the others of its band.</summary>
        public void BringToFront()
        {
            if (Parent != null && Parent.Controls.Remove(this))
            {
                Parent.Controls.Add(this);
            }
        }

        /// <summary>Draws the control under the others of its band.</summary>
        public void SendToBack()
        {
            if (Parent != null && Parent.Controls.Remove(this))
            {
                Parent.Controls.Insert(0, this);
            }
        }

        public bool Visible { get; set; } = true;

        public PointF LocationF { get; set; }

        public PointFloat LocationFloat
        {
            get => new PointFloat(LocationF.X, LocationF.Y);
            set => LocationF = new PointF(value.X, value.Y);
        }

        public SizeF SizeF { get; set; }

        public float WidthF
        {
            get => SizeF.Width;
            set => SizeF = new SizeF(value, SizeF.Height);
        }

        public float HeightF
        {
            get => SizeF.Height;
            set => SizeF = new SizeF(SizeF.Width, value);
        }

        public string Text { get; set; }

        public Font Font { get; set; }

        public Color ForeColor { get; set; } = Color.Black;

        public Color BackColor { get; set; } = Color.Transparent;

        public Color BorderColor { get; set; } = Color.Black;

        public BorderSide Borders { get; set; }

        public float BorderWidth { get; set; } = 1;

        public TextAlignment TextAlignment { get; set; } = TextAlignment.TopLeft;

        public PaddingInfo Padding { get; set; }

        internal RectangleF Bounds(float offset) => new RectangleF(LocationF.X, LocationF.Y + offset, SizeF.Width, SizeF.Height);

        internal virtual void Draw(Graphics graphics, float offset, Font font)
        {
            var bounds = Bounds(offset);
            if (BackColor.A > 0)
            {
                using (var brush = new SolidBrush(BackColor))
                {
                    graphics.FillRectangle(brush, bounds);
                }
            }

            using (var pen = new Pen(BorderColor, BorderWidth))
            {
                if ((Borders & BorderSide.Left) != 0)
                {
                    graphics.DrawLine(pen, bounds.Left, bounds.Top, bounds.Left, bounds.Bottom);
                }

                if ((Borders & BorderSide.Top) != 0)
                {
                    graphics.DrawLine(pen, bounds.Left, bounds.Top, bounds.Right, bounds.Top);
                }

                if ((Borders & BorderSide.Right) != 0)
                {
                    graphics.DrawLine(pen, bounds.Right, bounds.Top, bounds.Right, bounds.Bottom);
                }

                if ((Borders & BorderSide.Bottom) != 0)
                {
                    graphics.DrawLine(pen, bounds.Left, bounds.Bottom, bounds.Right, bounds.Bottom);
                }
            }
        }
    }

    /// <summary>A text in a box, aligned as asked, wrapped when WordWrap is on.</summary>
    public class XRLabel : XRControl
    {
        public bool Multiline { get; set; }

        public bool WordWrap { get; set; } = true;

        internal override void Draw(Graphics graphics, float offset, Font font)
        {
            base.Draw(graphics, offset, font);
            var bounds = Bounds(offset);
            bounds = new RectangleF(bounds.X + Padding.Left, bounds.Y + Padding.Top, bounds.Width - Padding.Left - Padding.Right, bounds.Height - Padding.Top - Padding.Bottom);
            var alignment = (int)TextAlignment;
            using (var format = new StringFormat { Alignment = (StringAlignment)(alignment % 3), LineAlignment = (StringAlignment)(alignment / 3), Trimming = StringTrimming.EllipsisCharacter })
            using (var brush = new SolidBrush(ForeColor))
            {
                if (!WordWrap)
                {
                    format.FormatFlags |= StringFormatFlags.NoWrap;
                }

                graphics.DrawString(Text ?? string.Empty, Font ?? font, brush, bounds, format);
            }
        }
    }

    public class XRLine : XRControl
    {
        public LineDirection LineDirection { get; set; }

        public float LineWidth { get; set; } = 1;

        internal override void Draw(Graphics graphics, float offset, Font font)
        {
            var b = Bounds(offset);
            using (var pen = new Pen(ForeColor, LineWidth))
            {
                if (LineDirection == LineDirection.Vertical)
                {
                    graphics.DrawLine(pen, b.X + b.Width / 2, b.Top, b.X + b.Width / 2, b.Bottom);
                }
                else
                {
                    graphics.DrawLine(pen, b.Left, b.Y + b.Height / 2, b.Right, b.Y + b.Height / 2);
                }
            }
        }
    }

    public enum LineDirection
    {
        Horizontal,
        Vertical,
    }

    public class XRShape : XRControl
    {
        public ShapeBase Shape { get; set; } = new ShapePolygon();

        public float Angle { get; set; }

        public Color FillColor { get; set; } = Color.Transparent;

        public bool Stretch { get; set; }

        internal override void Draw(Graphics graphics, float offset, Font font)
        {
            var b = Bounds(offset);
            if (!Stretch)
            {
                var side = Math.Min(b.Width, b.Height);
                b = new RectangleF(b.X + (b.Width - side) / 2, b.Y + (b.Height - side) / 2, side, side);
            }

            var points = Shape.GetPoints(b, Angle);
            using (var brush = new SolidBrush(FillColor))
            using (var pen = new Pen(ForeColor))
            {
                graphics.FillPolygon(brush, points);
                graphics.DrawPolygon(pen, points);
            }
        }
    }

    public struct PointFloat
    {
        public PointFloat(float x, float y)
        {
            X = x;
            Y = y;
        }

        public float X { get; set; }

        public float Y { get; set; }
    }

    /// <summary>Shows a report in a print preview form.</summary>
    public class ReportPrintTool : IDisposable
    {
        private PrintPreviewFormEx previewForm;

        public ReportPrintTool(XtraReport report)
            : this(report, true)
        {
        }

        /// <summary>The second argument says whether the report may be made before it is shown.</summary>
        public ReportPrintTool(XtraReport report, bool createDocument)
        {
            Report = report;
            if (createDocument)
            {
                report.CreateDocument();
            }
        }

        public XtraReport Report { get; }

        public PrintPreviewFormEx PreviewForm
        {
            get
            {
                if (previewForm == null)
                {
                    Report.CreateDocument();
                    previewForm = new PrintPreviewFormEx(Report.Document) { FindPage = Report.FindPage };
                }

                return previewForm;
            }
        }

        public void ShowPreview()
        {
            PreviewForm.Show();
        }

        public void Dispose()
        {
            previewForm?.Dispose();
        }
    }
}
