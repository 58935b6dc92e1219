// Stand-in for DevExpress.XtraGrid.Views.Grid.GridView (no registry serves DevExpress): the table
// view of a GridControl (a DataGridView): rows and columns from the data source, sorting by a
// click on a column header, cell clicks, custom cell drawing, row styles, conditional formats and
// the context menu of a column header (sort ascending, descending, clear sorting).
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.Utils.Menu;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Localization;
using DevExpress.XtraGrid.Menu;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid.ViewInfo;

namespace DevExpress.XtraGrid.Views.Grid
{
    /// <summary>
    /// Maps the table view onto the WinForms DataGridView behind GridControl, unlike DevExpress,
    /// which draws the view itself. Hit tests, clicks and painting come from that control's events.
    /// A grid column index becomes a GridColumn through the column's Tag, and row handles equal
    /// DataGridView row indexes.
    /// </summary>
    public class GridView : ColumnView
    {
        public GridView()
        {
        }

        public GridView(GridControl grid)
            : base(grid)
        {
        }

        public event RowCellClickEventHandler RowCellClick;
        public event RowClickEventHandler RowClick;
        public event RowCellCustomDrawEventHandler CustomDrawCell;
        public event RowStyleEventHandler RowStyle;
        public event PopupMenuShowingEventHandler PopupMenuShowing;
        public event FilterPopupListBoxEventHandler ShowFilterPopupListBox;

        public GridOptionsView OptionsView { get; } = new GridOptionsView();

        public GridOptionsCustomization OptionsCustomization { get; } = new GridOptionsCustomization();

        public GridOptionsMenu OptionsMenu { get; } = new GridOptionsMenu();

        public GridViewAppearances Appearance { get; } = new GridViewAppearances();

        /// <summary>The number of grouped columns; the stand-in shows the rows ungrouped.</summary>
        public int GroupCount { get; set; }

        public GridHitInfo CalcHitInfo(Point point)
        {
            var info = new GridHitInfo();
            if (GridControl == null)
            {
                return info;
            }

            var hit = GridControl.HitTest(point.X, point.Y);
            info.Column = hit.ColumnIndex >= 0 ? GridControl.Columns[hit.ColumnIndex].Tag as GridColumn : null;
            info.RowHandle = hit.RowIndex >= 0 ? hit.RowIndex : InvalidRowHandle;
            var onFilterButton = hit.Type == DataGridViewHitTestType.ColumnHeader && HasFilterButton(info.Column)
                && point.X >= GridControl.GetColumnDisplayRectangle(hit.ColumnIndex, false).Right - FilterButtonWidth;
            info.HitTest = onFilterButton ? GridHitTest.ColumnFilterButton
                : hit.Type == DataGridViewHitTestType.ColumnHeader ? GridHitTest.Column
                : hit.Type == DataGridViewHitTestType.Cell ? GridHitTest.RowCell
                : hit.Type == DataGridViewHitTestType.None ? GridHitTest.EmptyRow : GridHitTest.None;
            return info;
        }

        /// <summary>The rows on screen.</summary>
        public GridViewInfo GetViewInfo()
        {
            var info = new GridViewInfo();
            if (GridControl != null && RowCount > 0)
            {
                var first = TopRowIndex;
                var count = Math.Max(1, GridControl.DisplayedRowCount(true));
                for (var handle = first; handle < Math.Min(RowCount, first + count); handle++)
                {
                    info.RowsInfo.Add(new GridRowInfo(handle));
                }
            }

            return info;
        }

        internal override void OnCellMouseClick(DataGridViewCellMouseEventArgs e)
        {
            var column = e.ColumnIndex >= 0 ? GridControl.Columns[e.ColumnIndex].Tag as GridColumn : null;
            var mouse = new MouseEventArgs(e.Button, e.Clicks, e.X, e.Y, e.Delta);
            if (e.RowIndex >= 0)
            {
                RowCellClick?.Invoke(this, new RowCellClickEventArgs(mouse, e.RowIndex, column));
                RowClick?.Invoke(this, new RowClickEventArgs(mouse, e.RowIndex));
            }
            else if (e.RowIndex == -1 && e.Button == MouseButtons.Right && column != null)
            {
                // The column menu opens here without checking OptionsMenu.EnableColumnMenu, unlike
                // DevExpress, where false turns that menu off.
                ShowColumnMenu(column);
            }
        }

        /// <summary>A click on a header's filter button opens the column's value list instead of sorting.</summary>
        internal override void OnColumnHeaderMouseClick(DataGridViewCellMouseEventArgs e)
        {
            var column = GridControl.Columns[e.ColumnIndex].Tag as GridColumn;
            if (e.Button == MouseButtons.Left && !GridControl.MouseUpHandled && HasFilterButton(column) && e.X >= GridControl.Columns[e.ColumnIndex].Width - FilterButtonWidth)
            {
                ShowFilterList(column, e.ColumnIndex);
                return;
            }

            base.OnColumnHeaderMouseClick(e);
        }

        /// <summary>
        /// Shows the column's values as the ShowFilterPopupListBox handlers leave them (none: no
        /// list); choosing one filters the rows to it in the criteria language, "(All)" clears it.
        /// </summary>
        private void ShowFilterList(GridColumn column, int gridColumnIndex)
        {
            var combo = new ComboBox();
            combo.Items.AddRange(GetColumnValues(column).Select(v => (object)Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture)).Distinct().OrderBy(v => v).ToArray());
            ShowFilterPopupListBox?.Invoke(this, new FilterPopupListBoxEventArgs(column, combo));
            if (combo.Items.Count == 0)
            {
                return;
            }

            var menu = new ContextMenuStrip();
            menu.Items.Add("(All)", null, (s, a) => ActiveFilterString = string.Empty);
            foreach (var item in combo.Items)
            {
                var text = Convert.ToString(item);
                menu.Items.Add(text, null, (s, a) => ActiveFilterString = "[" + column.FieldName + "] = '" + text.Replace("'", "''") + "'");
            }

            var bounds = GridControl.GetColumnDisplayRectangle(gridColumnIndex, false);
            menu.Show(GridControl, new Point(bounds.Right - FilterButtonWidth, GridControl.ColumnHeadersHeight));
        }

        internal override void OnRowPrePaint(DataGridViewRowPrePaintEventArgs e)
        {
            var appearance = new AppearanceObject();
            var row = GetRow(e.RowIndex);
            // Only rules whose Rule is a FormatConditionRuleExpression change the look, unlike
            // DevExpress, which applies fitting rules of any kind; other kinds pass null to
            // ApplyPredefined and add nothing.
            foreach (var rule in FormatRules.Where(r => r.Enabled && r.ApplyToRow && r.Rule != null && r.Rule.IsFit(row)))
            {
                ApplyPredefined(rule.Rule as FormatConditionRuleExpression, appearance);
            }

            var state = (e.RowIndex % 2 == 0 ? GridRowCellState.Even : GridRowCellState.Odd)
                | (e.RowIndex == FocusedRowHandle ? GridRowCellState.Focused | (GridControl.Focused ? GridRowCellState.GridFocused : 0) : 0)
                | ((e.State & DataGridViewElementStates.Selected) != 0 ? GridRowCellState.Selected : 0);
            RowStyle?.Invoke(this, new RowStyleEventArgs(e.RowIndex, appearance, state));
            var style = GridControl.Rows[e.RowIndex].DefaultCellStyle;
            style.BackColor = appearance.BackColor;
            style.ForeColor = appearance.ForeColor;
            if (appearance.Font != null)
            {
                style.Font = appearance.Font;
            }
        }

        internal override void OnCellPainting(DataGridViewCellPaintingEventArgs e)
        {
            var column = GridControl.Columns[e.ColumnIndex].Tag as GridColumn;
            if (column == null)
            {
                return;
            }

            var row = GetRow(e.RowIndex);
            var appearance = new AppearanceObject { BackColor = e.CellStyle.BackColor, ForeColor = e.CellStyle.ForeColor, Font = e.CellStyle.Font };
            foreach (var rule in FormatRules.Where(r => r.Enabled && !r.ApplyToRow && r.Column == column && r.Rule != null && r.Rule.IsFit(row)))
            {
                ApplyPredefined(rule.Rule as FormatConditionRuleExpression, appearance);
            }

            e.CellStyle.BackColor = appearance.BackColor;
            e.CellStyle.ForeColor = appearance.ForeColor;
            e.CellStyle.Font = appearance.Font;
            if (CustomDrawCell == null)
            {
                return;
            }

            var args = new RowCellCustomDrawEventArgs(e, column, e.RowIndex, GetRowCellValue(e.RowIndex, column), Convert.ToString(e.FormattedValue), appearance);
            CustomDrawCell(this, args);
            e.Handled = args.Handled;
        }

        /// <summary>Applies a predefined look by its name ("Red Fill", "Green Text", "Bold Text"...).</summary>
        private static void ApplyPredefined(FormatConditionRuleExpression rule, AppearanceObject appearance)
        {
            var name = rule?.PredefinedName ?? string.Empty;
            // Predefined looks are guessed from words in the name, unlike DevExpress, which
            // defines each predefined appearance as a whole. The first colour word found gives a
            // light back colour when "Fill" appears, or a text colour otherwise. So "Green Fill
            // with Green Text" gives only a LightGreen background.
            var color = new[] { "Red", "Green", "Yellow", "Blue", "Orange", "Gray" }.FirstOrDefault(c => name.IndexOf(c, StringComparison.OrdinalIgnoreCase) >= 0);
            if (color != null)
            {
                if (name.IndexOf("Fill", StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    // "Red Fill" gives plain Red, because LightRed is not a known colour name.
                    appearance.BackColor = Color.FromName("Light" + color).IsKnownColor ? Color.FromName("Light" + color) : Color.FromName(color);
                }
                else
                {
                    appearance.ForeColor = Color.FromName(color);
                }
            }

            var font = appearance.Font ?? Control.DefaultFont;
            var fontStyle = font.Style
                | (name.IndexOf("Bold", StringComparison.OrdinalIgnoreCase) >= 0 ? FontStyle.Bold : 0)
                | (name.IndexOf("Italic", StringComparison.OrdinalIgnoreCase) >= 0 ? FontStyle.Italic : 0)
                | (name.IndexOf("Strikeout", StringComparison.OrdinalIgnoreCase) >= 0 ? FontStyle.Strikeout : 0);
            if (fontStyle != font.Style)
            {
                appearance.Font = new Font(font, fontStyle);
            }
        }

        private void ShowColumnMenu(GridColumn column)
        {
            var menu = new GridViewColumnMenu(this, column);
            var args = new PopupMenuShowingEventArgs(menu, new GridHitInfo { Column = column, HitTest = GridHitTest.Column, RowHandle = InvalidRowHandle });
            PopupMenuShowing?.Invoke(this, args);
            if (args.Allow && menu.Items.Count > 0)
            {
                menu.ToContextMenuStrip().Show(Control.MousePosition);
            }
        }
    }

    public delegate void RowCellClickEventHandler(object sender, RowCellClickEventArgs e);

    public delegate void RowClickEventHandler(object sender, RowClickEventArgs e);
}
