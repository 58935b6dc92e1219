// Stand-in for DevExpress.XtraPdfViewer.PdfViewer (no registry serves DevExpress): a WinForms
// control that lists a PDF document rather than rendering it (no served package renders PDF
// here): the document is opened with PDFsharp and each page is drawn as an outline of its size,
// scaled by the zoom and turned by RotationAngle, with its number and the document's title.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using PdfSharp.Pdf.IO;

namespace DevExpress.XtraPdfViewer
{
    public class PdfViewer : ScrollableControl
    {
        private const int Gap = 12;
        private readonly List<SizeF> pageSizes = new List<SizeF>();
        private float zoomFactor = 100f;
        private PdfZoomMode zoomMode = PdfZoomMode.ActualSize;
        private int rotationAngle;
        private string title;

        public PdfViewer()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
            AutoScroll = true;
            BackColor = SystemColors.ControlDark;
        }

        public string DocumentFilePath { get; private set; }

        /// <summary>
        /// Stored but never read in this stub, which draws no navigation pane, unlike the
        /// DevExpress viewer, which has a navigation pane that this setting controls.
        /// </summary>
        public PdfNavigationPaneVisibility NavigationPaneInitialVisibility { get; set; }

        /// <summary>The zoom in percent (100: actual size).</summary>
        public float ZoomFactor
        {
            get => zoomFactor;
            set
            {
                zoomFactor = Math.Max(1f, value);
                zoomMode = PdfZoomMode.Custom;
                UpdateLayout();
            }
        }

        public PdfZoomMode ZoomMode
        {
            get => zoomMode;
            set
            {
                zoomMode = value;
                UpdateLayout();
            }
        }

        /// <summary>The pages' rotation in degrees (a multiple of 90).</summary>
        public int RotationAngle
        {
            get => rotationAngle;
            set
            {
                rotationAngle = ((value % 360) + 360) % 360;
                UpdateLayout();
            }
        }

        public void LoadDocument(string path)
        {
            using (var stream = File.OpenRead(path))
            {
                LoadDocument(stream);
            }

            DocumentFilePath = path;
        }

        public void LoadDocument(Stream stream)
        {
            var buffer = new MemoryStream();
            stream.CopyTo(buffer);
            buffer.Position = 0;
            pageSizes.Clear();
            using (var document = PdfReader.Open(buffer, PdfDocumentOpenMode.Import))
            {
                foreach (var page in document.Pages)
                {
                    pageSizes.Add(new SizeF((float)page.Width.Point, (float)page.Height.Point));
                }

                title = document.Info.Title;
            }

            DocumentFilePath = null;
            UpdateLayout();
        }

        public void CloseDocument()
        {
            pageSizes.Clear();
            DocumentFilePath = null;
            title = null;
            UpdateLayout();
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            UpdateLayout();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var y = Gap + AutoScrollPosition.Y;
            if (!string.IsNullOrEmpty(title ?? DocumentFilePath))
            {
                TextRenderer.DrawText(e.Graphics, title ?? Path.GetFileName(DocumentFilePath), Font, new Point(Gap + AutoScrollPosition.X, y), Color.White);
                y += Font.Height + Gap;
            }

            for (var i = 0; i < pageSizes.Count; i++)
            {
                var size = PageSize(i);
                var bounds = new Rectangle(Math.Max(Gap, (ClientSize.Width - size.Width) / 2) + AutoScrollPosition.X, y, size.Width, size.Height);
                e.Graphics.FillRectangle(Brushes.White, bounds);
                e.Graphics.DrawRectangle(Pens.Black, bounds);
                TextRenderer.DrawText(e.Graphics, (i + 1) + " / " + pageSizes.Count, Font, bounds, Color.Gray, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
                y += size.Height + Gap;
            }
        }

        /// <summary>The page's size on screen in pixels (1 point = 1/72 inch).</summary>
        private Size PageSize(int index)
        {
            var page = pageSizes[index];
            if (rotationAngle == 90 || rotationAngle == 270)
            {
                page = new SizeF(page.Height, page.Width);
            }

            const float scale = 96f / 72f;
            var zoom = zoomMode == PdfZoomMode.FitToWidth ? (ClientSize.Width - 2 * Gap) / (page.Width * scale)
                : zoomMode == PdfZoomMode.FitToVisible ? Math.Min((ClientSize.Width - 2 * Gap) / (page.Width * scale), (ClientSize.Height - 2 * Gap) / (page.Height * scale))
                : zoomMode == PdfZoomMode.ActualSize ? 1f : zoomFactor / 100f;
            zoom = Math.Max(0.05f, zoom);
            return new Size((int)(page.Width * scale * zoom), (int)(page.Height * scale * zoom));
        }

        private void UpdateLayout()
        {
            var width = 0;
            var height = Gap;
            for (var i = 0; i < pageSizes.Count; i++)
            {
                var size = PageSize(i);
                width = Math.Max(width, size.Width + 2 * Gap);
                height += size.Height + Gap;
            }

            AutoScrollMinSize = new Size(width, height + Font.Height + Gap);
            Invalidate();
        }
    }

    public enum PdfZoomMode
    {
        Custom,
        ActualSize,
        FitToWidth,
        FitToVisible,
    }

    public enum PdfNavigationPaneVisibility
    {
        Default,
        Hidden,
    }
}
