// Stand-in for GrapeCity ActiveReports (no registry serves it): the rendered document of a
// section report, written from the callers in part 016. Called members only. A page keeps the
// texts of the controls laid out on it with their positions (inches) and draws them.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace GrapeCity.ActiveReports.Document.Section
{
    public enum PageOrientation { Default, Portrait, Landscape }

    public class Margins
    {
        public float Left { get; set; } = 1f;
        public float Right { get; set; } = 1f;
        public float Top { get; set; } = 1f;
        public float Bottom { get; set; } = 1f;
    }

    /// <summary>Paper and margins of a report, sizes in inches.</summary>
    public class PageSettings
    {
        public Margins Margins { get; } = new Margins();
        public PageOrientation Orientation { get; set; }
        public System.Drawing.Printing.PaperKind PaperKind { get; set; } = System.Drawing.Printing.PaperKind.A4;
        public string PaperName { get; set; }
        public string PaperSourceName { get; set; }
        public float PaperWidth { get; set; } = 8.27f;
        public float PaperHeight { get; set; } = 11.69f;
    }

    public class Page
    {
        /// <summary>Paper size in inches.</summary>
        public float Width { get; set; } = 8.27f;
        public float Height { get; set; } = 11.69f;
        public List<(RectangleF Bounds, string Text)> Items { get; } = new List<(RectangleF, string)>();

        /// <summary>Draws the page on a white bitmap at the given resolution.</summary>
        public Bitmap Render(float dpi)
        {
            var bmp = new Bitmap((int)(Width * dpi), (int)(Height * dpi));
            bmp.SetResolution(dpi, dpi);
            using (var g = Graphics.FromImage(bmp))
            {
                g.Clear(Color.White);
                g.ScaleTransform(dpi / 96f, dpi / 96f);
                Draw(g);
            }
            return bmp;
        }
        public string Text => string.Join(Environment.NewLine, Items.Select(i => i.Text));

        public void Draw(Graphics g)
        {
            using (var font = new Font(FontFamily.GenericSansSerif, 9f))
                foreach (var item in Items)
                {
                    var r = item.Bounds;
                    g.DrawString(item.Text ?? "", font, Brushes.Black, new RectangleF(r.X * 96, r.Y * 96, r.Width * 96, r.Height * 96));
                }
        }
    }
}

namespace GrapeCity.ActiveReports.Document
{
    using GrapeCity.ActiveReports.Document.Section;

    /// <summary>The document's printer: a PrintDocument that prints the pages one by one.</summary>
    public class Printer : PrintDocument
    {
        private readonly SectionDocument owner;
        private int next;
        internal Printer(SectionDocument owner) { this.owner = owner; }
        public string PrinterName { get => PrinterSettings.PrinterName; set => PrinterSettings.PrinterName = value; }
        // With no printer installed (Mono without a print system) the printer has no paper: no
        // default size and an empty list, which the callers take as "no default printer set".
        public PaperSize PaperSize { get { try { return DefaultPageSettings.PaperSize; } catch (InvalidPrinterException) { return null; } } set => DefaultPageSettings.PaperSize = value; }
        public PrinterSettings.PaperSizeCollection PaperSizes { get { try { return PrinterSettings.PaperSizes; } catch (InvalidPrinterException) { return new PrinterSettings.PaperSizeCollection(new PaperSize[0]); } } }

        protected override void OnBeginPrint(PrintEventArgs e) { next = 0; base.OnBeginPrint(e); }

        protected override void OnPrintPage(PrintPageEventArgs e)
        {
            base.OnPrintPage(e);
            if (next < owner.Pages.Count) owner.Pages[next++].Draw(e.Graphics);
            e.HasMorePages = next < owner.Pages.Count;
        }
    }

    public class SectionDocument
    {
        public SectionDocument() { Printer = new Printer(this); }
        public string Name { get; set; }
        public List<Page> Pages { get; } = new List<Page>();
        public Printer Printer { get; }

        /// <summary>Puts the text of the given pages on the clipboard.</summary>
        public void CopyToClipboard(int startIndex, int count)
        {
            var sb = new StringBuilder();
            foreach (var p in Pages.Skip(startIndex).Take(count)) sb.AppendLine(p.Text);
            if (sb.Length > 0) Clipboard.SetText(sb.ToString());
        }
    }
}
