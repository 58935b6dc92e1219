// Stand-in for DevExpress.XtraGrid.Views.BandedGrid (no registry serves DevExpress): a table view
// whose columns are grouped under bands. The stand-in shows the columns as a plain table (bands
// are kept for their callers, their headers are not drawn); RowHeight sets the rows' height.
using System.Collections.ObjectModel;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Grid;

namespace DevExpress.XtraGrid.Views.BandedGrid
{
    public class BandedGridView : GridView
    {
        private int rowHeight = -1;

        public BandedGridView()
        {
        }

        public BandedGridView(GridControl grid)
            : base(grid)
        {
        }

        public GridBandCollection Bands { get; } = new GridBandCollection();

        public ScrollStyleFlags ScrollStyle { get; set; }

        public int RowHeight
        {
            get => rowHeight;
            set
            {
                rowHeight = value;
                if (GridControl != null && value > 0)
                {
                    GridControl.RowTemplate.Height = value;
                }
            }
        }

        protected internal override GridColumn CreateColumn() => new BandedGridColumn();
    }

    public class AdvBandedGridView : BandedGridView
    {
        public AdvBandedGridView()
        {
        }

        public AdvBandedGridView(GridControl grid)
            : base(grid)
        {
        }
    }

    public class BandedGridColumn : GridColumn
    {
        public int RowCount { get; set; } = 1;
    }

    public class GridBand
    {
        public string Name { get; set; }

        public int VisibleIndex { get; set; }

        public int Width { get; set; }

        public Collection<BandedGridColumn> Columns { get; } = new Collection<BandedGridColumn>();

        public OptionsBand OptionsBand { get; } = new OptionsBand();
    }

    public class GridBandCollection : Collection<GridBand>
    {
        public void AddRange(GridBand[] bands)
        {
            foreach (var band in bands)
            {
                Add(band);
            }
        }
    }

    public class OptionsBand
    {
        public bool AllowSize { get; set; } = true;

        public bool FixedWidth { get; set; }
    }
}
