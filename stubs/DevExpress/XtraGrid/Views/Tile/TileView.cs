// Stand-in for DevExpress.XtraGrid.Views.Tile.TileView (no registry serves DevExpress): the tile
// (and Kanban) view of a GridControl. The stand-in shows each tile as a row of the grid's
// DataGridView, sorted by the group column so that each Kanban group's tiles stand together; a
// double click raises ItemDoubleClick.
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraEditors.TableLayout;

namespace DevExpress.XtraGrid.Views.Tile
{
    /// <summary>
    /// Tiles are DataGridView rows here, not drawn tiles as in DevExpress. A click on a row raises
    /// ItemClick and a double click raises ItemDoubleClick, each with just the row handle. Kanban
    /// counts scan every row and compare its group-column value with Equals.
    /// </summary>
    public class TileView : ColumnView
    {
        public TileView()
        {
        }

        public TileView(GridControl grid)
            : base(grid)
        {
        }

        public event TileViewItemClickEventHandler ItemDoubleClick;
        public event TileViewItemClickEventHandler ItemClick;
        public event TileViewItemCustomizeEventHandler ItemCustomize;
        public event GroupFooterButtonClickEventHandler GroupFooterButtonClick;
        public event GroupHeaderContextButtonClickEventHandler GroupHeaderContextButtonClick;
        public event TileViewBeforeItemDragEventHandler BeforeItemDrag;
        public event TileViewItemDropEventHandler ItemDrop;

        public TileViewOptionsTiles OptionsTiles { get; } = new TileViewOptionsTiles();

        public TileViewOptionsKanban OptionsKanban { get; } = new TileViewOptionsKanban();

        public TileViewOptionsDragDrop OptionsDragDrop { get; } = new TileViewOptionsDragDrop();

        public TileViewOptionsView OptionsView { get; } = new TileViewOptionsView();

        public TileViewColumns ColumnSet { get; } = new TileViewColumns();

        public TileViewItemElementCollection TileTemplate { get; } = new TileViewItemElementCollection();

        public List<TableRowDefinition> TileRows { get; } = new List<TableRowDefinition>();

        public List<TableColumnDefinition> TileColumns { get; } = new List<TableColumnDefinition>();

        public List<TableSpan> TileSpans { get; } = new List<TableSpan>();

        public TileViewAppearances Appearance { get; } = new TileViewAppearances();

        public Color FocusBorderColor { get; set; }

        protected internal override GridColumn CreateColumn() => new TileViewColumn();

        public void FocusInvalidRow()
        {
            FocusedRowHandle = InvalidRowHandle;
        }

        public KanbanGroup GetKanbanGroupByValue(object value) => OptionsKanban.Groups.FirstOrDefault(g => Equals(g.GroupValue, value));

        /// <summary>The number of tiles in the Kanban group (0 for no group).</summary>
        public int GetChildRowCount(KanbanGroup group)
        {
            var column = ColumnSet.GroupColumn;
            return group == null || column == null ? 0 : Enumerable.Range(0, RowCount).Count(h => Equals(GetRowCellValue(h, column), group.GroupValue));
        }

        /// <summary>The number of tiles in the Kanban group whose group value is that of the row.</summary>
        public int GetChildRowCount(int rowHandle)
        {
            var column = ColumnSet.GroupColumn;
            if (column == null)
            {
                return 0;
            }

            var value = GetRowCellValue(rowHandle, column);
            return Enumerable.Range(0, RowCount).Count(h => Equals(GetRowCellValue(h, column), value));
        }

        public override void RefreshData()
        {
            var group = ColumnSet.GroupColumn;
            if (group != null && group.SortOrder == ColumnSortOrder.None)
            {
                group.SetSort(ColumnSortOrder.Ascending, 0);
            }

            base.RefreshData();
        }

        internal override void OnCellMouseClick(DataGridViewCellMouseEventArgs e)
        {
            if (e.RowIndex >= 0)
            {
                ItemClick?.Invoke(this, new TileViewItemClickEventArgs(e.RowIndex));
            }
        }

        internal override void OnCellMouseDoubleClick(DataGridViewCellMouseEventArgs e)
        {
            if (e.RowIndex >= 0)
            {
                ItemDoubleClick?.Invoke(this, new TileViewItemClickEventArgs(e.RowIndex));
            }
        }
    }
}
