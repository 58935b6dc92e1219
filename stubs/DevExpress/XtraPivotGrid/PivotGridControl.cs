// Stand-in for DevExpress.XtraPivotGrid.PivotGridControl (no registry serves DevExpress): a
// WinForms control that aggregates its DataSource (a DataTable or DataView) by the visible row,
// column and data fields (PivotGridResult sums the data fields) and shows the result, with
// grand totals, in a read-only DataGridView. Right-clicking raises PopupMenuShowing (a field
// header gets the built-in menu: refresh, field list, filter, hide), double-clicking a cell raises
// CellDoubleClick; the field list and the filter popups are created through the view data that
// CreateData returns.
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.Utils.Menu;
using DevExpress.XtraPivotGrid.Customization;
using DevExpress.XtraPivotGrid.Data;

namespace DevExpress.XtraPivotGrid
{
    public class PivotGridControl : Control, IViewInfoControl, IPivotGridViewInfoDataOwner
    {
        /// <summary>Tags of the built-in header menu items.</summary>
        internal const int MenuRefreshData = -1000;
        internal const int MenuShowFieldList = -1001;
        internal const int MenuShowFilter = -1002;
        internal const int MenuHideField = 104;

        private readonly DataGridView _grid;
        private readonly PivotGridViewInfoData _data;
        private object _dataSource;
        private int _updateCount;
        private bool _refreshPending;
        private PivotGridResult _result;

        public PivotGridControl()
        {
            Fields = new PivotGridFieldCollection(this);
            FormatRules = new PivotGridFormatRuleCollection(this);
            Cells = new PivotGridCells(this);

            _grid = new DataGridView
            {
                Dock = DockStyle.Fill,
                ReadOnly = true,
                AllowUserToAddRows = false,
                AllowUserToDeleteRows = false,
                AllowUserToOrderColumns = false,
                RowHeadersVisible = false,
                EnableHeadersVisualStyles = false,
                SelectionMode = DataGridViewSelectionMode.CellSelect,
            };
            _grid.CellDoubleClick += OnGridCellDoubleClick;
            _grid.MouseUp += OnGridMouseUp;
            Controls.Add(_grid);

            _data = CreateData();
            _result = new PivotGridResult(this, null);
        }

        public event EventHandler<PopupMenuShowingEventArgs> PopupMenuShowing;
        public event EventHandler<PivotCellEventArgs> CellDoubleClick;
        public event EventHandler<PivotGridCustomFieldSortEventArgs> CustomFieldSort;
        public event EventHandler<PivotCustomDrawFieldValueEventArgs> CustomDrawFieldValue;
        public event EventHandler<PivotCustomDrawCellEventArgs> CustomDrawCell;
        public event EventHandler<PivotFieldEventArgs> FieldVisibleChanged;

        /// <summary>Images of the field list tree nodes, shared by every grid.</summary>
        public static ImageCollection CustomizationTreeNodeImages { get; set; }

        public PivotGridFieldCollection Fields { get; }

        public PivotGridGroupCollection Groups { get; } = new PivotGridGroupCollection();

        public PivotGridFormatRuleCollection FormatRules { get; }

        public PivotGridCells Cells { get; }

        public PivotGridOptionsView OptionsView { get; } = new PivotGridOptionsView();

        public PivotGridOptionsFilterPopup OptionsFilterPopup { get; } = new PivotGridOptionsFilterPopup();

        public PivotGridOptionsMenu OptionsMenu { get; } = new PivotGridOptionsMenu();

        public PivotGridOptionsCustomization OptionsCustomization { get; } = new PivotGridOptionsCustomization();

        public PivotGridAppearances Appearance { get; } = new PivotGridAppearances();

        public UserLookAndFeel LookAndFeel { get; } = new UserLookAndFeel();

        public Rectangle CustomizationFormBounds { get; set; }

        public object DataSource
        {
            get { return _dataSource; }
            set
            {
                _dataSource = value;
                RefreshData();
            }
        }

        PivotGridControl IViewInfoControl.PivotGrid => this;

        PivotGridViewInfoData IPivotGridViewInfoDataOwner.DataViewInfo => _data;

        internal PivotGridResult Result => _result;

        internal DataGridView Grid => _grid;

        public void BeginUpdate()
        {
            _updateCount++;
        }

        public void EndUpdate()
        {
            if (_updateCount > 0)
            {
                _updateCount--;
            }

            if (_updateCount == 0 && _refreshPending)
            {
                RefreshData();
            }
        }

        public void BeginInit()
        {
            BeginUpdate();
        }

        public void EndInit()
        {
            EndUpdate();
        }

        /// <summary>Recalculates the cells from the data source and shows them.</summary>
        public void RefreshData()
        {
            if (_updateCount > 0)
            {
                _refreshPending = true;
                return;
            }

            _refreshPending = false;
            _result = new PivotGridResult(this, GetTable());
            _data.ViewInfo.Reset();
            ShowResult();
        }

        public PivotGridHitInfo CalcHitInfo(Point point)
        {
            var hit = _grid.HitTest(point.X - _grid.Left, point.Y - _grid.Top);
            var rowFieldCount = _result.RowFields.Count;
            if (hit.ColumnIndex < 0)
            {
                return new PivotGridHitInfo(PivotGridHitTest.None, null);
            }

            if (hit.ColumnIndex < rowFieldCount)
            {
                var field = _result.RowFields[hit.ColumnIndex];
                if (hit.Type == DataGridViewHitTestType.ColumnHeader)
                {
                    return new PivotGridHitInfo(PivotGridHitTest.HeadersArea, field);
                }

                return hit.Type == DataGridViewHitTestType.Cell
                    ? new PivotGridHitInfo(PivotGridHitTest.Value, field)
                    : new PivotGridHitInfo(PivotGridHitTest.None, null);
            }

            if (hit.Type == DataGridViewHitTestType.ColumnHeader)
            {
                return new PivotGridHitInfo(PivotGridHitTest.Value, _result.InnermostColumnField);
            }

            return hit.Type == DataGridViewHitTestType.Cell
                ? new PivotGridHitInfo(PivotGridHitTest.Cell, _result.GetDataField(hit.ColumnIndex - rowFieldCount))
                : new PivotGridHitInfo(PivotGridHitTest.None, null);
        }

        /// <summary>Opens the field list, a window created by the view data.</summary>
        public void ShowCustomization()
        {
            var form = _data.CreateCustomizationFormInternal(CustomizationFormStyle.Simple);
            if (!CustomizationFormBounds.IsEmpty)
            {
                form.StartPosition = FormStartPosition.Manual;
                form.Bounds = CustomizationFormBounds;
            }

            form.Show(FindForm());
        }

        /// <summary>Opens the filter popup of a visible field.</summary>
        public void ShowFilterPopup(PivotGridField field)
        {
            var header = _data.ViewInfo.FindHeader(field);
            // The popup is placed at the mouse pointer rather than under the field header as in
            // DevExpress. A field that is not visible has no header, so nothing opens for it.
            header?.ShowFilterPopup(this, new Rectangle(PointToClient(MousePosition), Size.Empty));
        }

        /// <summary>Writes the fields (names, captions, areas, positions, visibility, formats) as XML.</summary>
        public void SaveLayoutToStream(Stream stream, PivotGridOptionsLayout options)
        {
            // The XML shape is this stub's own, not the layout format DevExpress writes, and it
            // stores only the attributes added below.
            var root = new XElement("PivotGridLayout");
            foreach (var field in Fields)
            {
                var element = new XElement("Field", new XAttribute("Name", field.Name ?? string.Empty));
                if (options.StoreDataSettings)
                {
                    element.Add(
                        new XAttribute("FieldName", field.FieldName ?? string.Empty),
                        new XAttribute("Caption", field.Caption ?? string.Empty),
                        new XAttribute("DisplayFolder", field.DisplayFolder ?? string.Empty),
                        new XAttribute("AllowedAreas", field.AllowedAreas),
                        new XAttribute("SortMode", field.SortMode),
                        new XAttribute("FormatType", field.CellFormat.FormatType),
                        new XAttribute("FormatString", field.CellFormat.FormatString ?? string.Empty));
                }

                if (options.Columns.StoreLayout)
                {
                    element.Add(
                        new XAttribute("Area", field.Area),
                        new XAttribute("AreaIndex", field.AreaIndex),
                        new XAttribute("Visible", field.Visible));
                }

                root.Add(element);
            }

            var writer = new StreamWriter(stream);
            writer.Write(root.ToString());
            writer.Flush();
        }

        /// <summary>
        /// Reads a layout written by SaveLayoutToStream. Saved fields are matched to the grid's by
        /// Name; Columns.AddNewColumns adds unmatched saved fields, Columns.RemoveOldColumns drops
        /// grid fields the layout lacks.
        /// </summary>
        public void RestoreLayoutFromStream(Stream stream, PivotGridOptionsLayout options)
        {
            var root = XElement.Load(new StreamReader(stream));
            BeginUpdate();
            try
            {
                var matched = new HashSet<PivotGridField>();
                var positions = new List<Tuple<PivotGridField, int>>();
                foreach (var element in root.Elements("Field"))
                {
                    var name = (string)element.Attribute("Name");
                    var field = Fields.FirstOrDefault(f => (f.Name ?? string.Empty) == name && !matched.Contains(f));
                    if (field == null)
                    {
                        if (!options.Columns.AddNewColumns)
                        {
                            continue;
                        }

                        field = new PivotGridField { Name = name };
                        Fields.Add(field);
                    }

                    matched.Add(field);
                    if (element.Attribute("FieldName") != null)
                    {
                        field.FieldName = (string)element.Attribute("FieldName");
                        field.Caption = (string)element.Attribute("Caption");
                        field.DisplayFolder = (string)element.Attribute("DisplayFolder");
                        field.AllowedAreas = Parse<PivotGridAllowedAreas>(element, "AllowedAreas");
                        field.SortMode = Parse<PivotSortMode>(element, "SortMode");
                        field.CellFormat.FormatType = Parse<FormatType>(element, "FormatType");
                        field.CellFormat.FormatString = (string)element.Attribute("FormatString");
                    }

                    if (element.Attribute("Area") != null)
                    {
                        field.Area = Parse<PivotArea>(element, "Area");
                        field.Visible = (bool)element.Attribute("Visible");
                        positions.Add(Tuple.Create(field, (int)element.Attribute("AreaIndex")));
                    }
                }

                foreach (var position in positions)
                {
                    position.Item1.AreaIndex = position.Item2;
                }

                if (options.Columns.RemoveOldColumns)
                {
                    foreach (var field in Fields.Where(f => !matched.Contains(f)).ToList())
                    {
                        Fields.Remove(field);
                    }
                }
            }
            finally
            {
                EndUpdate();
            }
        }

        protected virtual PivotGridViewInfoData CreateData()
        {
            return new PivotGridViewInfoData(this);
        }

        internal List<PivotGridField> GetAreaFields(PivotArea area)
        {
            return Fields
                .Select((field, index) => new { field, index })
                .Where(x => x.field.Area == area && x.field.Visible)
                .OrderBy(x => x.field.StoredAreaIndex < 0 ? int.MaxValue : x.field.StoredAreaIndex)
                .ThenBy(x => x.index)
                .Select(x => x.field)
                .ToList();
        }

        internal void OnFieldChanged()
        {
            RefreshData();
        }

        internal void OnFieldVisibleChanged(PivotGridField field)
        {
            FieldVisibleChanged?.Invoke(this, new PivotFieldEventArgs(field));
            RefreshData();
        }

        internal void RaiseCustomFieldSort(PivotGridCustomFieldSortEventArgs e)
        {
            CustomFieldSort?.Invoke(this, e);
        }

        internal object GetListSourceColumnValue(int listSourceRowIndex, string columnName)
        {
            var table = GetTable();
            var value = table.Rows[listSourceRowIndex][columnName];
            return value == DBNull.Value ? null : value;
        }

        internal Rectangle GetSelection()
        {
            var offset = _result.RowFields.Count;
            var cells = _grid.SelectedCells.Cast<DataGridViewCell>().Where(c => c.ColumnIndex >= offset).ToList();
            if (cells.Count < 2)
            {
                return Rectangle.Empty;
            }

            var left = cells.Min(c => c.ColumnIndex) - offset;
            var top = cells.Min(c => c.RowIndex);
            return Rectangle.FromLTRB(left, top, cells.Max(c => c.ColumnIndex) - offset + 1, cells.Max(c => c.RowIndex) + 1);
        }

        internal Point GetFocusedCell()
        {
            var current = _grid.CurrentCell;
            if (current == null)
            {
                return new Point(0, 0);
            }

            return new Point(Math.Max(0, current.ColumnIndex - _result.RowFields.Count), current.RowIndex);
        }

        internal DataTable GetTable()
        {
            // Only a DataTable or a DataView is read, and a DataView is copied through ToTable, so
            // its row filter and sort apply. Any other DataSource gives no table, while DevExpress
            // also binds to other list sources.
            if (_dataSource is DataView view)
            {
                return view.ToTable();
            }

            return _dataSource as DataTable;
        }

        private static T Parse<T>(XElement element, string name)
        {
            return (T)Enum.Parse(typeof(T), (string)element.Attribute(name));
        }

        private void ShowResult()
        {
            _grid.Rows.Clear();
            _grid.Columns.Clear();
            var result = _result;
            if (result.ColumnCount == 0)
            {
                return;
            }

            foreach (var field in result.RowFields)
            {
                _grid.Columns.Add("row_" + _grid.Columns.Count, field.HeaderText);
            }

            for (var c = 0; c < result.ColumnCount; c++)
            {
                var column = _grid.Columns[_grid.Columns.Add("cell_" + c, GetColumnHeader(c))];
                var grandTotal = result.IsGrandTotalColumn(c);
                // Each column header is reported once, at the innermost level with the innermost
                // column field and a null value, even when several column fields nest. DevExpress
                // raises the event for every header cell at every level, each with its own value.
                var appearance = DrawFieldValue(true, Math.Max(0, result.ColumnFields.Count - 1), result.InnermostColumnField,
                    grandTotal ? PivotGridValueType.GrandTotal : PivotGridValueType.Value, null);
                ApplyAppearance(column.HeaderCell.Style, appearance);
            }

            for (var r = 0; r < result.RowCount; r++)
            {
                var values = new object[_grid.Columns.Count];
                var rowKey = result.GetRowKey(r);
                for (var f = 0; f < result.RowFields.Count; f++)
                {
                    values[f] = rowKey == null ? (f == 0 ? "Grand Total" : string.Empty) : Convert.ToString(rowKey[f], CultureInfo.CurrentCulture);
                }

                for (var c = 0; c < result.ColumnCount; c++)
                {
                    values[result.RowFields.Count + c] = result.GetDataField(c).CellFormat.GetDisplayText(result.GetValue(c, r));
                }

                var gridRow = _grid.Rows[_grid.Rows.Add(values)];
                for (var f = 0; f < result.RowFields.Count; f++)
                {
                    var appearance = DrawFieldValue(false, f, result.RowFields[f],
                        rowKey == null ? PivotGridValueType.GrandTotal : PivotGridValueType.Value, rowKey?[f]);
                    ApplyAppearance(gridRow.Cells[f].Style, appearance);
                }

                for (var c = 0; c < result.ColumnCount; c++)
                {
                    var cell = new PivotCellEventArgs(result, c, r);
                    var grandTotal = cell.RowValueType == PivotGridValueType.GrandTotal || cell.ColumnValueType == PivotGridValueType.GrandTotal;
                    var appearance = Copy(grandTotal ? Appearance.GrandTotalCell : Appearance.Cell);
                    // The event is raised once per data cell each time RefreshData rebuilds the
                    // rows, and Selected is always false. DevExpress raises it while painting,
                    // with the cell's real selection state, so here a handler's colors last until
                    // the next refresh.
                    CustomDrawCell?.Invoke(this, new PivotCustomDrawCellEventArgs(cell, false, appearance));
                    ApplyAppearance(gridRow.Cells[result.RowFields.Count + c].Style, appearance);
                }
            }
        }

        private string GetColumnHeader(int columnIndex)
        {
            var parts = new List<string>();
            var key = _result.GetColumnKey(columnIndex);
            if (key == null)
            {
                parts.Add("Grand Total");
            }
            else
            {
                parts.AddRange(key.Select(v => Convert.ToString(v, CultureInfo.CurrentCulture)));
            }

            if (_result.DataFields.Count > 1 || parts.Count == 0)
            {
                parts.Add(_result.GetDataField(columnIndex).HeaderText);
            }

            return string.Join(" | ", parts);
        }

        private AppearanceObject DrawFieldValue(bool isColumn, int level, PivotGridField field, PivotGridValueType valueType, object value)
        {
            var appearance = Copy(valueType == PivotGridValueType.GrandTotal ? Appearance.FieldValueGrandTotal : Appearance.FieldValue);
            var item = new PivotFieldValueItem(isColumn, level, field, value);
            CustomDrawFieldValue?.Invoke(this, new PivotCustomDrawFieldValueEventArgs(item, valueType, appearance));
            return appearance;
        }

        private static AppearanceObject Copy(AppearanceObject source)
        {
            var copy = new AppearanceObject
            {
                BackColor = source.BackColor,
                BorderColor = source.BorderColor,
                ForeColor = source.ForeColor,
            };
            copy.Options.UseBackColor = source.Options.UseBackColor;
            copy.Options.UseBorderColor = source.Options.UseBorderColor;
            copy.Options.UseForeColor = source.Options.UseForeColor;
            return copy;
        }

        /// <summary>
        /// Only the back and fore colors reach the DataGridView cell style, and the border color
        /// that Copy carries is not drawn. DevExpress paints the border color when UseBorderColor
        /// is set.
        /// </summary>
        private static void ApplyAppearance(DataGridViewCellStyle style, AppearanceObject appearance)
        {
            if (appearance.Options.UseBackColor)
            {
                style.BackColor = appearance.BackColor;
            }

            if (appearance.Options.UseForeColor)
            {
                style.ForeColor = appearance.ForeColor;
            }
        }

        private void OnGridCellDoubleClick(object sender, DataGridViewCellEventArgs e)
        {
            var cell = Cells.GetCellInfo(e.ColumnIndex - _result.RowFields.Count, e.RowIndex);
            if (cell != null && e.ColumnIndex >= _result.RowFields.Count)
            {
                CellDoubleClick?.Invoke(this, cell);
            }
        }

        private void OnGridMouseUp(object sender, MouseEventArgs e)
        {
            if (e.Button != MouseButtons.Right)
            {
                return;
            }

            var point = new Point(e.X + _grid.Left, e.Y + _grid.Top);
            var hitInfo = CalcHitInfo(point);
            var menu = new DXPopupMenu();
            if (hitInfo.HitTest == PivotGridHitTest.HeadersArea)
            {
                AddHeaderMenuItems(menu, hitInfo.Field);
            }

            PopupMenuShowing?.Invoke(this, new PopupMenuShowingEventArgs(menu, point));
            if (menu.Items.Any(i => i.Visible))
            {
                menu.ToContextMenuStrip().Show(this, point);
            }
        }

        private void AddHeaderMenuItems(DXPopupMenu menu, PivotGridField field)
        {
            menu.Items.Add(new DXMenuItem("Reload Data", (o, e) => RefreshData()) { Tag = MenuRefreshData });
            menu.Items.Add(new DXMenuItem("Show Field List", (o, e) => ShowCustomization()) { Tag = MenuShowFieldList, BeginGroup = true });
            menu.Items.Add(new DXMenuItem("Show Filter", (o, e) => ShowFilterPopup(field)) { Tag = MenuShowFilter, BeginGroup = true });
            // Only Always adds the Hide item. DevExpress also allows hiding under
            // WhenCustomizationFormVisible while the field list is open, which this stub never
            // offers.
            if (OptionsCustomization.AllowHideFields == AllowHideFieldsType.Always)
            {
                menu.Items.Add(new DXMenuItem("Hide", (o, e) => field.Visible = false) { Tag = MenuHideField, BeginGroup = true });
            }
        }
    }
}
