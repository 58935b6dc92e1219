// Stand-in for DevExpress.XtraGrid.Views.WinExplorer.WinExplorerView (no registry serves
// DevExpress): the file-explorer-like view of a GridControl. The stand-in shows each item as a
// row of the grid's DataGridView (its text column first); a double click raises ItemDoubleClick.
using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;

namespace DevExpress.XtraGrid.Views.WinExplorer
{
    /// <summary>
    /// Takes hits and double clicks from the grid's DataGridView cells. CalcHitInfo gives a hit
    /// cell's row index as the handle, and InvalidRowHandle for any other hit or when no
    /// GridControl is set. A double click on any cell of a row at index 0 or above raises
    /// ItemDoubleClick with that index.
    /// </summary>
    public class WinExplorerView : ColumnView
    {
        public WinExplorerView()
        {
        }

        public WinExplorerView(GridControl grid)
            : base(grid)
        {
        }

        public event WinExplorerViewItemDoubleClickEventHandler ItemDoubleClick;

        public WinExplorerViewColumns ColumnSet { get; } = new WinExplorerViewColumns();

        public WinExplorerViewOptionsView OptionsView { get; } = new WinExplorerViewOptionsView();

        public WinExplorerViewOptionsImageLoad OptionsImageLoad { get; } = new WinExplorerViewOptionsImageLoad();

        public WinExplorerViewAppearances Appearance { get; } = new WinExplorerViewAppearances();

        public int GroupCount { get; set; }

        public void FocusInvalidRow()
        {
            FocusedRowHandle = InvalidRowHandle;
        }

        public WinExplorerViewHitInfo CalcHitInfo(Point point)
        {
            var info = new WinExplorerViewHitInfo();
            if (GridControl != null)
            {
                var hit = GridControl.HitTest(point.X, point.Y);
                info.RowHandle = hit.Type == DataGridViewHitTestType.Cell ? hit.RowIndex : InvalidRowHandle;
            }

            return info;
        }

        internal override void OnCellMouseDoubleClick(DataGridViewCellMouseEventArgs e)
        {
            if (e.RowIndex >= 0)
            {
                ItemDoubleClick?.Invoke(this, new WinExplorerViewItemDoubleClickEventArgs(e.RowIndex));
            }
        }
    }

    public class WinExplorerViewColumns
    {
        public GridColumn TextColumn { get; set; }

        public GridColumn DescriptionColumn { get; set; }

        public GridColumn GroupColumn { get; set; }

        public GridColumn CheckBoxColumn { get; set; }

        public GridColumn EnabledColumn { get; set; }

        public GridColumn SmallImageColumn { get; set; }

        public GridColumn MediumImageColumn { get; set; }

        public GridColumn LargeImageColumn { get; set; }

        public GridColumn ExtraLargeImageColumn { get; set; }
    }

    public enum WinExplorerViewStyle
    {
        Default,
        ExtraLarge,
        Large,
        Medium,
        Small,
        Tiles,
        List,
    }

    public class WinExplorerViewOptionsView
    {
        public WinExplorerViewStyle Style { get; set; }
    }

    public class WinExplorerViewOptionsImageLoad
    {
        public DevExpress.Utils.ImageContentAnimationType AnimationType { get; set; }
    }

    public class WinExplorerViewAppearances
    {
        public AppearanceObject EmptySpace { get; } = new AppearanceObject();
    }

    public class WinExplorerViewHitInfo
    {
        public int RowHandle { get; set; } = int.MinValue;

        public bool InItem => RowHandle >= 0;
    }

    public class WinExplorerViewItemDoubleClickEventArgs : EventArgs
    {
        public WinExplorerViewItemDoubleClickEventArgs(int rowHandle)
        {
            RowHandle = rowHandle;
        }

        public int RowHandle { get; }
    }

    public delegate void WinExplorerViewItemDoubleClickEventHandler(object sender, WinExplorerViewItemDoubleClickEventArgs e);
}
