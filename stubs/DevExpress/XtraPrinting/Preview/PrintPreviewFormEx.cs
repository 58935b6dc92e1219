// Stand-in for DevExpress.XtraPrinting.Preview.PrintPreviewFormEx (no registry serves
// DevExpress): a print preview form: a WinForms PrintPreviewControl of a PrintDocument under a
// bar manager with a "Main Menu" bar (File: print, close) and a "Toolbar" bar: open and save
// (pages as PNG images), print, find (the page of a text, when the document's owner can tell),
// page background, watermark, zoom.
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Drawing.Printing;
using System.IO;
using System.Windows.Forms;
using DevExpress.XtraBars;

namespace DevExpress.XtraPrinting.Preview
{
    public class PrintPreviewFormEx : Form
    {
        private readonly PrintPreviewControl preview = new PrintPreviewControl { Dock = DockStyle.Fill };
        private string watermark;

        public PrintPreviewFormEx(PrintDocument document)
        {
            Text = "Print Preview";
            Width = 800;
            Height = 600;
            StartPosition = FormStartPosition.CenterParent;
            Controls.Add(preview);
            preview.Document = document;
            document.PrintPage += DrawWatermark;
            PrintBarManager = new PrintBarManager { Form = this };
            var mainMenu = new Bar(PrintBarManager, "Main Menu");
            var file = new BarSubItem { Caption = "File" };
            PrintBarManager.Items.Add(file);
            mainMenu.AddItem(file);
            var toolbar = new Bar(PrintBarManager, "Toolbar");
            var print = Add(toolbar, "bbiPrint", "Print", Print);
            file.AddItem(print);
            file.AddItem(Add(null, "bbiClosePreview", "Close", Close));
            Add(toolbar, "bbiOpen", "Open", Open);
            Add(toolbar, "bbiSave", "Save", Save);
            Add(toolbar, "bbiFind", "Find", Find);
            Add(toolbar, "bbiFillBackground", "Page Color", FillBackground);
            Add(toolbar, "bbiWatermark", "Watermark", SetWatermark);
            Add(toolbar, "bbiZoomIn", "Zoom In", () => preview.Zoom *= 1.25);
            Add(toolbar, "bbiZoomOut", "Zoom Out", () => preview.Zoom /= 1.25);
        }

        public PrintBarManager PrintBarManager { get; }

        public PrintDocument Document => preview.Document;

        /// <summary>The page (from 0) that shows a text, or -1; set by the document's owner.</summary>
        internal Func<string, int> FindPage { get; set; }

        private BarButtonItem Add(Bar bar, string name, string caption, Action action)
        {
            var item = new BarButtonItem(PrintBarManager, caption) { Name = name };
            item.ItemClick += (s, e) => action();
            bar?.AddItem(item);
            return item;
        }

        private void Print()
        {
            using (var dialog = new PrintDialog { Document = Document, UseEXDialog = true })
            {
                if (dialog.ShowDialog(this) == DialogResult.OK)
                {
                    Document.Print();
                }
            }
        }

        /// <summary>Saves each page as a PNG image, named after the chosen file with its page number.</summary>
        private void Save()
        {
            using (var dialog = new SaveFileDialog { Filter = "PNG images|*.png", DefaultExt = "png" })
            {
                if (dialog.ShowDialog(this) != DialogResult.OK)
                {
                    return;
                }

                var controller = new PreviewPrintController();
                var previous = Document.PrintController;
                Document.PrintController = controller;
                try
                {
                    Document.Print();
                }
                finally
                {
                    Document.PrintController = previous;
                }

                var pages = controller.GetPreviewPageInfo();
                var name = Path.Combine(Path.GetDirectoryName(dialog.FileName) ?? string.Empty, Path.GetFileNameWithoutExtension(dialog.FileName));
                for (var i = 0; i < pages.Length; i++)
                {
                    pages[i].Image.Save(pages.Length == 1 ? name + ".png" : name + "_" + (i + 1) + ".png", ImageFormat.Png);
                }
            }
        }

        /// <summary>Shows a saved page image.</summary>
        private void Open()
        {
            using (var dialog = new OpenFileDialog { Filter = "PNG images|*.png" })
            {
                if (dialog.ShowDialog(this) != DialogResult.OK)
                {
                    return;
                }

                var form = new Form { Text = Path.GetFileName(dialog.FileName), Width = 800, Height = 600 };
                form.Controls.Add(new PictureBox { Dock = DockStyle.Fill, SizeMode = PictureBoxSizeMode.Zoom, Image = Image.FromFile(dialog.FileName) });
                form.Show(this);
            }
        }

        private void Find()
        {
            var text = Prompt("Find", null);
            var page = string.IsNullOrEmpty(text) || FindPage == null ? -1 : FindPage(text);
            if (page >= 0)
            {
                preview.StartPage = page;
            }
        }

        private void FillBackground()
        {
            using (var dialog = new ColorDialog { Color = preview.BackColor })
            {
                if (dialog.ShowDialog(this) == DialogResult.OK)
                {
                    preview.BackColor = dialog.Color;
                }
            }
        }

        private void SetWatermark()
        {
            watermark = Prompt("Watermark", watermark);
            preview.InvalidatePreview();
        }

        /// <summary>Asks for a text (null when cancelled).</summary>
        private string Prompt(string caption, string value)
        {
            using (var form = new Form { Text = caption, Width = 320, Height = 120, FormBorderStyle = FormBorderStyle.FixedDialog, StartPosition = FormStartPosition.CenterParent, MinimizeBox = false, MaximizeBox = false })
            {
                var box = new TextBox { Text = value ?? string.Empty, Dock = DockStyle.Top };
                var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
                form.Controls.Add(box);
                form.Controls.Add(ok);
                form.AcceptButton = ok;
                return form.ShowDialog(this) == DialogResult.OK ? box.Text : null;
            }
        }

        private void DrawWatermark(object sender, PrintPageEventArgs e)
        {
            if (string.IsNullOrEmpty(watermark))
            {
                return;
            }

            var state = e.Graphics.Save();
            e.Graphics.ResetTransform();
            e.Graphics.TranslateTransform(e.PageBounds.Width / 2f, e.PageBounds.Height / 2f);
            e.Graphics.RotateTransform(-45);
            using (var font = new Font(FontFamily.GenericSansSerif, 48, FontStyle.Bold))
            using (var brush = new SolidBrush(Color.FromArgb(60, Color.Gray)))
            using (var format = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center })
            {
                e.Graphics.DrawString(watermark, font, brush, PointF.Empty, format);
            }

            e.Graphics.Restore(state);
        }
    }

    /// <summary>The bar manager of a print preview form.</summary>
    public class PrintBarManager : BarManager
    {
    }
}
