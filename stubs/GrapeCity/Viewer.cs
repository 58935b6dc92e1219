// Stand-in for GrapeCity ActiveReports (no registry serves it): the report viewer control,
// written from the callers in part 016 (Reports/ActiveReport/Viewer.vb). Called members only.
// It shows the document's pages one after another, scaled by Zoom.
using System;
using System.Drawing;
using System.Windows.Forms;
using GrapeCity.ActiveReports.Document;

namespace GrapeCity.Viewer.Common.Model
{
    public enum ViewType { Single, Multiple, Continuous }
}

namespace GrapeCity.ActiveReports.Viewer.Win
{
    public class ReportViewerSettings
    {
        private readonly Viewer owner;
        private int currentPage = 1;
        private float zoom = 1f;
        internal ReportViewerSettings(Viewer owner) { this.owner = owner; }
        public int CurrentPage { get => currentPage; set { currentPage = Math.Max(1, value); owner.Invalidate(); } }
        public float Zoom { get => zoom; set { zoom = value <= 0 ? 1f : value; owner.Invalidate(); } }
        /// <summary>
        /// ViewType and the row and column counts are only stored, and OnPaint always draws just
        /// the current page. The ActiveReports viewer lays out several pages in its Multiple and
        /// Continuous views.
        /// </summary>
        public GrapeCity.Viewer.Common.Model.ViewType ViewType { get; set; }
        public int MultiplePageRows { get; set; } = 1;
        public int MultiplePageCols { get; set; } = 1;
    }

    public class ViewerToolbar
    {
        public ToolStrip ToolStrip { get; } = new ToolStrip();
    }

    public class Viewer : UserControl
    {
        private SectionDocument document;

        public Viewer()
        {
            ReportViewer = new ReportViewerSettings(this);
            TableOfContents = new TreeView { Dock = DockStyle.Left, Visible = false };
            TableOfContents.AfterSelect += (s, e) => TableOfContentsAfterSelect?.Invoke(this, e);
            Controls.Add(TableOfContents);
            Controls.Add(Toolbar.ToolStrip);
            DoubleBuffered = true;
        }

        public ReportViewerSettings ReportViewer { get; }
        public TreeView TableOfContents { get; }
        public ViewerToolbar Toolbar { get; } = new ViewerToolbar();
        public SectionDocument Document { get => document; set { document = value; ReportViewer.CurrentPage = 1; Invalidate(); } }

        public event TreeViewEventHandler TableOfContentsAfterSelect;

        /// <summary>Asks for a text and moves to the first page that holds it.</summary>
        public void ShowFindDialog()
        {
            if (document == null) return;
            using (var f = new Form { Text = "Find", Width = 300, Height = 100 })
            {
                var box = new TextBox { Dock = DockStyle.Top };
                var ok = new Button { Text = "OK", Dock = DockStyle.Bottom, DialogResult = DialogResult.OK };
                f.Controls.Add(box); f.Controls.Add(ok); f.AcceptButton = ok;
                if (f.ShowDialog(this) != DialogResult.OK || box.Text.Length == 0) return;
                for (int i = 0; i < document.Pages.Count; i++)
                    if (document.Pages[i].Text.IndexOf(box.Text, StringComparison.CurrentCultureIgnoreCase) >= 0) { ReportViewer.CurrentPage = i + 1; return; }
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (document == null || document.Pages.Count == 0) return;
            int index = Math.Min(ReportViewer.CurrentPage, document.Pages.Count) - 1;
            e.Graphics.ScaleTransform(ReportViewer.Zoom, ReportViewer.Zoom);
            document.Pages[index].Draw(e.Graphics);
        }
    }
}
