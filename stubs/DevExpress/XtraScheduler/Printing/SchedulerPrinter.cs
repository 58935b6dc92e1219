// Stand-in for DevExpress.XtraScheduler.Printing.Native.SchedulerPrinter (no registry serves
// DevExpress): prints a scheduler as it is shown, scaled to the page.
using System;
using System.Drawing;
using System.Drawing.Printing;

namespace DevExpress.XtraScheduler.Printing.Native
{
    public class SchedulerPrinter
    {
        public SchedulerPrinter(SchedulerControl control)
        {
            Control = control;
        }

        public SchedulerControl Control { get; }

        public PrintDocument CreateDocument()
        {
            var document = new PrintDocument();
            document.PrintPage += (s, e) =>
            {
                using (var image = new Bitmap(Math.Max(1, Control.Width), Math.Max(1, Control.Height)))
                {
                    Control.DrawToBitmap(image, new Rectangle(Point.Empty, image.Size));
                    var scale = Math.Min((float)e.MarginBounds.Width / image.Width, (float)e.MarginBounds.Height / image.Height);
                    e.Graphics.DrawImage(image, e.MarginBounds.Left, e.MarginBounds.Top, image.Width * scale, image.Height * scale);
                }
            };
            return document;
        }
    }
}
