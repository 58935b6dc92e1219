// Stand-in for DevExpress.XtraScheduler.Printing.Native.SchedulerPrinter (no registry serves
// DevExpress): prints a scheduler: with a chosen print style a page for each day, week or month
// of the style's range (the view and start set for the page, then put back), else the scheduler
// as it is shown, each scaled to the page.
using System;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;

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
            var style = Control.PrintStyles.Current;
            var pages = style?.PageStarts().ToList();
            var index = 0;
            document.BeginPrint += (s, e) => index = 0;
            document.PrintPage += (s, e) =>
            {
                var viewType = Control.ActiveViewType;
                var start = Control.Start;
                try
                {
                    if (style != null && pages.Count > 0)
                    {
                        Control.ActiveViewType = style.ViewType;
                        Control.Start = pages[index];
                    }

                    using (var image = new Bitmap(Math.Max(1, Control.Width), Math.Max(1, Control.Height)))
                    {
                        Control.DrawToBitmap(image, new Rectangle(Point.Empty, image.Size));
                        var scale = Math.Min((float)e.MarginBounds.Width / image.Width, (float)e.MarginBounds.Height / image.Height);
                        e.Graphics.DrawImage(image, e.MarginBounds.Left, e.MarginBounds.Top, image.Width * scale, image.Height * scale);
                    }
                }
                finally
                {
                    Control.ActiveViewType = viewType;
                    Control.Start = start;
                }

                index++;
                e.HasMorePages = pages != null && index < pages.Count;
            };
            if (style != null)
            {
                document.DefaultPageSettings.Margins = style.PageSettings.Margins;
            }

            return document;
        }
    }
}
