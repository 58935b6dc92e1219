// Stand-in for DevExpress.XtraGrid.Views.Base.RowCellCustomDrawEventArgs (no registry serves
// DevExpress): a cell about to be painted; a handler may paint it (DefaultDraw paints the cell as
// usual first) and set Handled.
using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraGrid.Columns;

namespace DevExpress.XtraGrid.Views.Base
{
    public class RowCellCustomDrawEventArgs : EventArgs
    {
        private readonly DataGridViewCellPaintingEventArgs paint;

        internal RowCellCustomDrawEventArgs(DataGridViewCellPaintingEventArgs paint, GridColumn column, int rowHandle, object cellValue, string displayText, AppearanceObject appearance)
        {
            this.paint = paint;
            Column = column;
            RowHandle = rowHandle;
            CellValue = cellValue;
            DisplayText = displayText;
            Appearance = appearance;
        }

        public GridColumn Column { get; }

        public int RowHandle { get; }

        public object CellValue { get; }

        public string DisplayText { get; set; }

        public AppearanceObject Appearance { get; }

        public DevExpress.Utils.Drawing.GraphicsCache Cache => cache ?? (cache = new DevExpress.Utils.Drawing.GraphicsCache(paint.Graphics));

        private DevExpress.Utils.Drawing.GraphicsCache cache;

        public Rectangle Bounds => paint.CellBounds;

        public bool Handled { get; set; }

        /// <summary>Paints the cell as it would be painted without the handler.</summary>
        public void DefaultDraw()
        {
            paint.Paint(paint.ClipBounds, DataGridViewPaintParts.All);
            Handled = true;
        }
    }

    public delegate void RowCellCustomDrawEventHandler(object sender, RowCellCustomDrawEventArgs e);
}
