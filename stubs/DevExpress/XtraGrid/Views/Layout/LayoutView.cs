// Stand-in for DevExpress.XtraGrid.Views.Layout.LayoutView (no registry serves DevExpress): the card
// view of a GridControl. The stand-in shows each card as a row of the grid's DataGridView; a click
// on a card raises CardClick and, on a field, FieldValueClick.
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Layout.Events;
using DevExpress.XtraGrid.Views.Layout.ViewInfo;

namespace DevExpress.XtraGrid.Views.Layout
{
    /// <summary>
    /// Shows each card as a DataGridView row instead of drawing cards, as DevExpress does. The row
    /// header stands for the card caption and the cells for its fields. CalcHitInfo reports only
    /// CardCaption, FieldValue or None from the control's hit test.
    /// </summary>
    public class LayoutView : ColumnView
    {
        public LayoutView()
        {
            Columns = new LayoutViewColumnCollection(base.Columns);
        }

        public LayoutView(GridControl grid)
            : base(grid)
        {
            Columns = new LayoutViewColumnCollection(base.Columns);
        }

        public new LayoutViewColumnCollection Columns { get; }

        public event CardClickEventHandler CardClick;
        public event FieldValueClickEventHandler FieldValueClick;
        public event LayoutViewCardCaptionImageEventHandler CustomCardCaptionImage;
        public event RowObjectCustomDrawEventHandler CustomDrawCardBackground;

        /// <summary>The layout every card follows.</summary>
        public LayoutViewCard TemplateCard { get; set; } = new LayoutViewCard();

        /// <summary>Paints the cards again.</summary>
        public void Refresh()
        {
            GridControl?.Refresh();
        }

        /// <summary>What lies under the point: a card's caption (its row header), a field or nothing.</summary>
        public LayoutViewHitInfo CalcHitInfo(Point point)
        {
            var info = new LayoutViewHitInfo { View = this, HitPoint = point };
            if (GridControl == null)
            {
                return info;
            }

            var hit = GridControl.HitTest(point.X, point.Y);
            info.RowHandle = hit.RowIndex >= 0 ? hit.RowIndex : InvalidRowHandle;
            info.Column = hit.ColumnIndex >= 0 ? GridControl.Columns[hit.ColumnIndex].Tag as GridColumn : null;
            info.HitTest = hit.Type == DataGridViewHitTestType.RowHeader ? LayoutViewHitTest.CardCaption
                : hit.Type == DataGridViewHitTestType.Cell ? LayoutViewHitTest.FieldValue : LayoutViewHitTest.None;
            return info;
        }

        internal override void OnRowPrePaint(DataGridViewRowPrePaintEventArgs e)
        {
            // Row headers hold the caption, so they are switched on or off on every row paint,
            // from ShowCardCaption and the visible column count.
            GridControl.RowHeadersVisible = OptionsView.ShowCardCaption && VisibleColumns.Count > 0;
            if (CustomDrawCardBackground == null)
            {
                return;
            }

            var args = new RowObjectCustomDrawEventArgs(new DevExpress.Utils.Drawing.GraphicsCache(e.Graphics), e.RowBounds, e.RowIndex);
            CustomDrawCardBackground(this, args);
            if (args.Handled)
            {
                e.PaintParts &= ~(DataGridViewPaintParts.Background | DataGridViewPaintParts.SelectionBackground);
            }
        }

        /// <summary>Paints the card caption (CardCaptionFormat, {0}: the card's number) and its image in the row header.</summary>
        internal override void OnRowPostPaint(DataGridViewRowPostPaintEventArgs e)
        {
            if (!GridControl.RowHeadersVisible || GridControl.RowHeadersWidth <= 0)
            {
                return;
            }

            var header = new Rectangle(e.RowBounds.X, e.RowBounds.Y, GridControl.RowHeadersWidth, e.RowBounds.Height);
            var args = new LayoutViewCardCaptionImageEventArgs(e.RowIndex);
            CustomCardCaptionImage?.Invoke(this, args);
            var x = header.X + 2;
            if (args.Image != null)
            {
                var size = Math.Min(header.Height - 4, args.Image.Height);
                e.Graphics.DrawImage(args.Image, new Rectangle(x, header.Y + (header.Height - size) / 2, size, size));
                x += size + 2;
            }

            TextRenderer.DrawText(e.Graphics, GetCardCaption(e.RowIndex), GridControl.Font, new Rectangle(x, header.Y, header.Right - x, header.Height), GridControl.ForeColor, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
        }

        /// <summary>The card's caption from CardCaptionFormat: {0} the card's number, {1} the card count, {2}, {3}... the display texts of the columns in order.</summary>
        public string GetCardCaption(int rowHandle)
        {
            var values = new object[] { rowHandle + 1, RowCount }.Concat(Columns.Select(c => GetRowCellDisplayText(rowHandle, c))).ToArray();
            return string.IsNullOrEmpty(CardCaptionFormat) ? string.Empty : string.Format(CardCaptionFormat, values);
        }

        public LayoutViewOptionsView OptionsView { get; } = new LayoutViewOptionsView();

        public LayoutViewOptionsSingleRecordMode OptionsSingleRecordMode { get; } = new LayoutViewOptionsSingleRecordMode();

        public LayoutViewAppearances Appearance { get; } = new LayoutViewAppearances();

        public Size CardMinSize { get; set; } = new Size(200, 20);

        public string CardCaptionFormat { get; set; }

        public int CardVertInterval { get; set; }

        public Control ActiveEditor => GridControl?.EditingControl;

        protected internal override GridColumn CreateColumn() => new LayoutViewColumn();

        internal override void OnCellMouseClick(DataGridViewCellMouseEventArgs e)
        {
            if (e.RowIndex < 0)
            {
                return;
            }

            CardClick?.Invoke(this, new CardClickEventArgs(e.RowIndex, e.Button, e.Clicks, new Point(e.X, e.Y)));
            if (e.ColumnIndex >= 0 && GridControl.Columns[e.ColumnIndex].Tag is GridColumn column)
            {
                FieldValueClick?.Invoke(this, new FieldValueClickEventArgs(e.RowIndex, column, GetRowCellValue(e.RowIndex, column), e.Button, e.Clicks, new Point(e.X, e.Y)));
            }
        }
    }

    public enum LayoutViewMode
    {
        SingleRecord,
        Row,
        Column,
        MultiRow,
        MultiColumn,
        Carousel,
    }

    public class LayoutViewOptionsView
    {
        public LayoutViewMode ViewMode { get; set; } = LayoutViewMode.MultiRow;

        public bool ShowCardCaption { get; set; } = true;

        public bool ShowHeaderPanel { get; set; } = true;

        public bool AllowHotTrackFields { get; set; } = true;

        public CardsAlignment CardsAlignment { get; set; }

        public ContentAlignment ContentAlignment { get; set; } = ContentAlignment.TopLeft;

        public FocusRectStyle FocusRectStyle { get; set; }
    }

    public enum CardsAlignment
    {
        Center,
        Near,
    }

    public enum FocusRectStyle
    {
        Default,
        None,
        CardFocusBorder,
        OneColor,
    }

    public class LayoutViewOptionsSingleRecordMode
    {
        public bool StretchCardToViewWidth { get; set; }

        public bool StretchCardToViewHeight { get; set; }
    }

    public class LayoutViewAppearances
    {
        public AppearanceObject ViewBackground { get; } = new AppearanceObject();

        public AppearanceObject SeparatorLine { get; } = new AppearanceObject();
    }
}
