// Stand-in for DevExpress.XtraPrinting.Preview.PrintPreviewFormEx (no registry serves
// DevExpress): a print preview form: a WinForms PrintPreviewControl of a PrintDocument under a
// bar manager whose "Toolbar" bar prints and zooms.
using System.Drawing.Printing;
using System.Windows.Forms;
using DevExpress.XtraBars;

namespace DevExpress.XtraPrinting.Preview
{
    public class PrintPreviewFormEx : Form
    {
        private readonly PrintPreviewControl preview = new PrintPreviewControl { Dock = DockStyle.Fill };

        public PrintPreviewFormEx(PrintDocument document)
        {
            Text = "Print Preview";
            Width = 800;
            Height = 600;
            StartPosition = FormStartPosition.CenterParent;
            Controls.Add(preview);
            preview.Document = document;
            PrintBarManager = new PrintBarManager { Form = this };
            var toolbar = new Bar(PrintBarManager, "Toolbar");
            var print = new BarButtonItem(PrintBarManager, "Print");
            print.ItemClick += (s, e) =>
            {
                using (var dialog = new PrintDialog { Document = document, UseEXDialog = true })
                {
                    if (dialog.ShowDialog(this) == DialogResult.OK)
                    {
                        document.Print();
                    }
                }
            };
            var zoomIn = new BarButtonItem(PrintBarManager, "Zoom In");
            zoomIn.ItemClick += (s, e) => preview.Zoom *= 1.25;
            var zoomOut = new BarButtonItem(PrintBarManager, "Zoom Out");
            zoomOut.ItemClick += (s, e) => preview.Zoom /= 1.25;
            toolbar.AddItems(new BarItem[] { print, zoomIn, zoomOut });
        }

        public PrintBarManager PrintBarManager { get; }

        public PrintDocument Document => preview.Document;
    }

    /// <summary>The bar manager of a print preview form.</summary>
    public class PrintBarManager : BarManager
    {
    }
}
