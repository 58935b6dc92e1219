// Stand-in for DevExpress.XtraGrid.GridControl (no registry serves DevExpress): a WinForms
// DataGridView in virtual mode that shows its MainView. The view reads the rows from DataSource
// (a DataTable, DataView, list or IListSource), filters and sorts them; the control asks it for
// the columns and the cell texts and passes clicks, keys and painting on to it.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Scrolling;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid;
using DevExpress.XtraGrid.Views.Layout;
using DevExpress.XtraGrid.Views.Tile;
using DevExpress.XtraGrid.Views.WinExplorer;

namespace DevExpress.XtraGrid
{
    public class GridControl : DataGridView
    {
        private readonly HCrkScrollBar horizontalBar = new HCrkScrollBar { Visible = false };
        private readonly VCrkScrollBar verticalBar = new VCrkScrollBar { Visible = false };
        private bool syncingBars;
        private BaseView mainView;
        private object dataSource;
        private int updateCount;

        public GridControl()
        {
            VirtualMode = true;
            // Cells can never be edited in this stub, whatever the view's options say, while a
            // DevExpress GridView is editable by default.
            ReadOnly = true;
            AllowUserToAddRows = false;
            AllowUserToDeleteRows = false;
            AllowUserToResizeRows = false;
            RowHeadersVisible = false;
            AutoGenerateColumns = false;
            SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            BackgroundColor = SystemColors.Window;
            BorderStyle = BorderStyle.None;
            RepositoryItems = new RepositoryItemCollection();
            ScrollBars = ScrollBars.None;
            Controls.Add(verticalBar);
            Controls.Add(horizontalBar);
            verticalBar.ValueChanged += (s, e) => ScrollToBars();
            horizontalBar.ValueChanged += (s, e) => ScrollToBars();
        }

        /// <summary>The view the control shows; a view set here is also added to ViewCollection.</summary>
        public BaseView MainView
        {
            get => mainView;
            set
            {
                mainView = value;
                if (value != null)
                {
                    value.GridControl = this;
                    if (!ViewCollection.Contains(value))
                    {
                        ViewCollection.Add(value);
                    }

                    (value as ColumnView)?.OnDataSourceChanged();
                }
            }
        }

        public List<BaseView> ViewCollection { get; } = new List<BaseView>();

        public RepositoryItemCollection RepositoryItems { get; }

        public bool ShowOnlyPredefinedDetails { get; set; }

        public DevExpress.LookAndFeel.UserLookAndFeel LookAndFeel { get; } = new DevExpress.LookAndFeel.UserLookAndFeel();

        public new object DataSource
        {
            get => dataSource;
            set
            {
                dataSource = value;
                (mainView as ColumnView)?.OnDataSourceChanged();
            }
        }

        internal bool IsUpdateLocked => updateCount > 0;

        public void BeginUpdate()
        {
            updateCount++;
        }

        public void EndUpdate()
        {
            if (updateCount > 0 && --updateCount == 0)
            {
                (mainView as ColumnView)?.RefreshData();
            }
        }

        public void RefreshDataSource()
        {
            (mainView as ColumnView)?.OnDataSourceChanged();
        }

        /// <summary>A new view of the named kind ("GridView", "LayoutView", "TileView", "WinExplorerView") on this control.</summary>
        public BaseView CreateView(string viewName)
        {
            switch (viewName)
            {
                case "GridView":
                    return new GridView(this);
                case "LayoutView":
                    return new LayoutView(this);
                case "TileView":
                    return new TileView(this);
                case "WinExplorerView":
                    return new WinExplorerView(this);
                default:
                    throw new ArgumentException("Unknown view " + viewName, nameof(viewName));
            }
        }

        /// <summary>Sets the scroll bars to the rows' height and the columns' width (in pixels).</summary>
        internal void UpdateScrollBars()
        {
            syncingBars = true;
            try
            {
                var rowsHeight = RowCount * RowTemplate.Height;
                var viewHeight = Math.Max(1, ClientSize.Height - ColumnHeadersHeight - (horizontalBar.Visible ? horizontalBar.Height : 0));
                verticalBar.Visible = rowsHeight > viewHeight;
                verticalBar.Maximum = Math.Max(0, rowsHeight);
                verticalBar.LargeChange = viewHeight + 1;
                verticalBar.SmallChange = RowTemplate.Height;
                var columnsWidth = Columns.GetColumnsWidth(DataGridViewElementStates.Visible);
                var viewWidth = Math.Max(1, ClientSize.Width - (verticalBar.Visible ? verticalBar.Width : 0));
                horizontalBar.Visible = columnsWidth > viewWidth;
                horizontalBar.Maximum = Math.Max(0, columnsWidth);
                horizontalBar.LargeChange = viewWidth + 1;
            }
            finally
            {
                syncingBars = false;
            }
        }

        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            UpdateScrollBars();
        }

        protected override void OnRowsAdded(DataGridViewRowsAddedEventArgs e)
        {
            base.OnRowsAdded(e);
            UpdateScrollBars();
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            if (verticalBar.Visible)
            {
                verticalBar.Value -= Math.Sign(e.Delta) * 3 * RowTemplate.Height;
            }
        }

        private void ScrollToBars()
        {
            if (syncingBars || RowCount == 0)
            {
                return;
            }

            var row = Math.Min(RowCount - 1, verticalBar.Value / Math.Max(1, RowTemplate.Height));
            if (row >= 0 && FirstDisplayedScrollingRowIndex != row)
            {
                FirstDisplayedScrollingRowIndex = row;
                (mainView as ColumnView)?.OnTopRowChanged();
            }

            HorizontalScrollingOffset = horizontalBar.Value;
        }

        protected override void OnCellValueNeeded(DataGridViewCellValueEventArgs e)
        {
            base.OnCellValueNeeded(e);
            if (mainView is ColumnView view)
            {
                e.Value = view.GetDisplayCellValue(e.RowIndex, e.ColumnIndex);
            }
        }

        protected override void OnCellPainting(DataGridViewCellPaintingEventArgs e)
        {
            base.OnCellPainting(e);
            if (!e.Handled && mainView is ColumnView headerView && e.RowIndex == -1 && e.ColumnIndex >= 0)
            {
                headerView.OnHeaderPainting(e);
            }

            if (!e.Handled && mainView is ColumnView view && e.RowIndex >= 0 && e.ColumnIndex >= 0)
            {
                view.OnCellPainting(e);
                // Only picture editors are drawn as images here. Cells of any other ColumnEdit,
                // check boxes included, show their display text, where DevExpress draws the editor
                // itself.
                if (!e.Handled && Columns[e.ColumnIndex].Tag is Columns.GridColumn column && column.ColumnEdit is RepositoryItemPictureEdit
                    && view.GetRowCellValue(e.RowIndex, column) is Image image)
                {
                    e.PaintBackground(e.ClipBounds, true);
                    var bounds = e.CellBounds;
                    var scale = Math.Min(1f, Math.Min((float)bounds.Width / image.Width, (float)bounds.Height / image.Height));
                    var size = new Size((int)(image.Width * scale), (int)(image.Height * scale));
                    e.Graphics.DrawImage(image, new Rectangle(bounds.X + (bounds.Width - size.Width) / 2, bounds.Y + (bounds.Height - size.Height) / 2, size.Width, size.Height));
                    e.Handled = true;
                }
            }
        }

        protected override void OnRowPrePaint(DataGridViewRowPrePaintEventArgs e)
        {
            base.OnRowPrePaint(e);
            (mainView as ColumnView)?.OnRowPrePaint(e);
        }

        protected override void OnRowPostPaint(DataGridViewRowPostPaintEventArgs e)
        {
            base.OnRowPostPaint(e);
            (mainView as ColumnView)?.OnRowPostPaint(e);
        }

        protected override void OnCellMouseClick(DataGridViewCellMouseEventArgs e)
        {
            base.OnCellMouseClick(e);
            (mainView as ColumnView)?.OnCellMouseClick(e);
        }

        protected override void OnCellMouseDoubleClick(DataGridViewCellMouseEventArgs e)
        {
            base.OnCellMouseDoubleClick(e);
            (mainView as ColumnView)?.OnCellMouseDoubleClick(e);
        }

        protected override void OnColumnHeaderMouseClick(DataGridViewCellMouseEventArgs e)
        {
            base.OnColumnHeaderMouseClick(e);
            (mainView as ColumnView)?.OnColumnHeaderMouseClick(e);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            mainView?.RaiseMouseDown(DevExpress.Utils.DXMouseEventArgs.GetMouseArgs(e));
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            mainView?.RaiseMouseMove(DevExpress.Utils.DXMouseEventArgs.GetMouseArgs(e));
        }

        /// <summary>The view's MouseUp handlers run first; one that sets Handled keeps a header click from sorting.</summary>
        protected override void OnMouseUp(MouseEventArgs e)
        {
            var args = DevExpress.Utils.DXMouseEventArgs.GetMouseArgs(e);
            mainView?.RaiseMouseUp(args);
            MouseUpHandled = args.Handled;
            try
            {
                base.OnMouseUp(e);
            }
            finally
            {
                MouseUpHandled = false;
            }
        }

        internal bool MouseUpHandled { get; private set; }

        protected override void OnDoubleClick(EventArgs e)
        {
            base.OnDoubleClick(e);
            var point = PointToClient(MousePosition);
            mainView?.RaiseDoubleClick(new DevExpress.Utils.DXMouseEventArgs(MouseButtons.Left, 2, point.X, point.Y, 0));
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            mainView?.RaiseKeyDown(e);
        }

        protected override void OnSelectionChanged(EventArgs e)
        {
            base.OnSelectionChanged(e);
            (mainView as ColumnView)?.OnGridSelectionChanged();
        }

        protected override void OnScroll(ScrollEventArgs e)
        {
            base.OnScroll(e);
            if (e.ScrollOrientation == ScrollOrientation.VerticalScroll)
            {
                (mainView as ColumnView)?.OnTopRowChanged();
            }
        }
    }
}
