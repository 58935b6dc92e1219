// Stand-in for DevExpress.XtraGrid.Views.Base.ColumnView (no registry serves DevExpress): a view of
// rows and columns over the grid's DataSource. It reads the rows (a DataTable, DataView, list or
// IListSource), keeps those that pass the filter criteria, the CustomRowFilter handlers and the
// find text, sorts them by the sorted columns and shows them in the grid's DataGridView. A row
// handle is the row's place in that order; focus and selection follow the DataGridView's.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;
using DevExpress.Data;
using DevExpress.Data.Filtering;
using DevExpress.Data.Filtering.Helpers;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Layout;

namespace DevExpress.XtraGrid.Views.Base
{
    public class ColumnView : BaseView
    {
        public const int InvalidRowHandle = int.MinValue;

        private readonly List<int> rows = new List<int>();
        private IList source = new object[0];
        private PropertyDescriptorCollection properties = new PropertyDescriptorCollection(null);
        private int focusedRowHandle = InvalidRowHandle;
        private int selectionLock;
        private int dataUpdateCount;
        private bool syncing;
        private string activeFilterString = string.Empty;
        private string findFilterText = string.Empty;

        public ColumnView()
        {
            Columns = new GridColumnCollection(this);
        }

        public ColumnView(GridControl grid)
            : this()
        {
            GridControl = grid;
        }

        public event FocusedRowChangedEventHandler FocusedRowChanged;
        public event FocusedRowObjectChangedEventHandler FocusedRowObjectChanged;
        public event CustomColumnDataEventHandler CustomUnboundColumnData;
        public event CustomColumnDisplayTextEventHandler CustomColumnDisplayText;
        public event RowFilterEventHandler CustomRowFilter;
        public event SelectionChangedEventHandler SelectionChanged;
        public event SelectionChangingEventHandler SelectionChanging;
        public event EventHandler StartSorting;
        public event EventHandler ColumnFilterChanged;
        public event EventHandler DataSourceChanged;
        public event EventHandler TopRowChanged;
        public event EventHandler Layout;

        public GridColumnCollection Columns { get; }

        public ColumnViewOptionsBehavior OptionsBehavior { get; } = new ColumnViewOptionsBehavior();

        public ColumnViewOptionsSelection OptionsSelection { get; } = new ColumnViewOptionsSelection();

        public ColumnViewOptionsFind OptionsFind { get; } = new ColumnViewOptionsFind();

        public ColumnViewOptionsFilter OptionsFilter { get; } = new ColumnViewOptionsFilter();

        public GridFormatRuleCollection FormatRules { get; } = new GridFormatRuleCollection();

        public GridColumnSortInfoCollection SortInfo => new GridColumnSortInfoCollection(this);

        /// <summary>The columns the rows are sorted by, in sort order.</summary>
        public IList<GridColumn> SortedColumns => Columns.Where(c => c.SortOrder != ColumnSortOrder.None).OrderBy(c => c.SortIndex).ToList();

        /// <summary>The visible columns, in their visible order.</summary>
        public IList<GridColumn> VisibleColumns => Columns.Where(c => c.Visible).OrderBy(c => c.VisibleIndex).ToList();

        public object DataSource => GridControl?.DataSource;

        /// <summary>
        /// No grouping exists in this stub, so both counts give the number of filtered rows. In a
        /// grouped DevExpress GridView, RowCount also counts the group rows.
        /// </summary>
        public int RowCount => rows.Count;

        public int DataRowCount => rows.Count;

        public GridColumn FocusedColumn { get; set; }

        /// <summary>The filter in the criteria language (a restored layout brings it back).</summary>
        internal string ActiveFilterString
        {
            // This property is internal here, while DevExpress makes ActiveFilterString public.
            get => activeFilterString;
            set
            {
                activeFilterString = value ?? string.Empty;
                ColumnFilterChanged?.Invoke(this, EventArgs.Empty);
                RefreshData();
            }
        }

        /// <summary>Rows are shown only when a visible column's text contains this text (any case).</summary>
        public string FindFilterText
        {
            get => findFilterText;
            set
            {
                findFilterText = value ?? string.Empty;
                RefreshData();
            }
        }

        public void ApplyFindFilter(string text)
        {
            FindFilterText = text;
        }

        public int FocusedRowHandle
        {
            get => focusedRowHandle;
            set => SetFocusedRowHandle(IsValidRowHandle(value) ? value : InvalidRowHandle);
        }

        public int TopRowIndex
        {
            get => GridControl == null || rows.Count == 0 ? 0 : Math.Max(0, GridControl.FirstDisplayedScrollingRowIndex);
            set
            {
                if (GridControl != null && value >= 0 && value < GridControl.RowCount)
                {
                    GridControl.FirstDisplayedScrollingRowIndex = value;
                    OnTopRowChanged();
                }
            }
        }

        internal bool IsValidRowHandle(int rowHandle) => rowHandle >= 0 && rowHandle < rows.Count;

        public object GetRow(int rowHandle) => IsValidRowHandle(rowHandle) ? source[rows[rowHandle]] : null;

        public DataRow GetDataRow(int rowHandle) => (GetRow(rowHandle) as DataRowView)?.Row ?? GetRow(rowHandle) as DataRow;

        public object GetFocusedRow() => GetRow(focusedRowHandle);

        public object FocusedRowObject => GetFocusedRow();

        /// <summary>The row's index in the data source, or -1.</summary>
        public int GetDataSourceRowIndex(int rowHandle) => IsValidRowHandle(rowHandle) ? rows[rowHandle] : -1;

        /// <summary>The handle of the data source row at the index, or InvalidRowHandle when it is filtered out.</summary>
        public int GetRowHandle(int dataSourceIndex)
        {
            var handle = rows.IndexOf(dataSourceIndex);
            return handle < 0 ? InvalidRowHandle : handle;
        }

        /// <summary>The handle of the row that is (or equals) the object, or InvalidRowHandle.</summary>
        public int FindRow(object row)
        {
            for (var handle = 0; handle < rows.Count; handle++)
            {
                var item = source[rows[handle]];
                if (ReferenceEquals(item, row) || Equals(item, row) || (item is DataRowView view && ReferenceEquals(view.Row, row)))
                {
                    return handle;
                }
            }

            return InvalidRowHandle;
        }

        public object GetRowCellValue(int rowHandle, GridColumn column) => IsValidRowHandle(rowHandle) ? GetListSourceValue(rows[rowHandle], column) : null;

        public string GetRowCellDisplayText(int rowHandle, GridColumn column)
        {
            if (!IsValidRowHandle(rowHandle))
            {
                return string.Empty;
            }

            var value = GetRowCellValue(rowHandle, column);
            var text = column.ColumnEdit?.GetDisplayText(column.DisplayFormat, value) ?? column.DisplayFormat.GetDisplayText(value);
            var args = new CustomColumnDisplayTextEventArgs(column, value, text, rows[rowHandle]);
            CustomColumnDisplayText?.Invoke(this, args);
            return args.DisplayText;
        }

        public int[] GetSelectedRows()
        {
            if (GridControl == null)
            {
                return IsValidRowHandle(focusedRowHandle) ? new[] { focusedRowHandle } : new int[0];
            }

            return GridControl.SelectedRows.Cast<DataGridViewRow>().Select(r => r.Index).Where(IsValidRowHandle).OrderBy(i => i).ToArray();
        }

        public bool IsRowSelected(int rowHandle) => GetSelectedRows().Contains(rowHandle);

        public void SelectRow(int rowHandle)
        {
            if (GridControl != null && IsValidRowHandle(rowHandle))
            {
                ChangeSelection(() => GridControl.Rows[rowHandle].Selected = true, CollectionChangeAction.Add);
            }
        }

        public void SelectAll()
        {
            ChangeSelection(() => GridControl?.SelectAll(), CollectionChangeAction.Refresh);
        }

        public void ClearSelection()
        {
            ChangeSelection(() => GridControl?.ClearSelection(), CollectionChangeAction.Refresh);
        }

        public void BeginSelection()
        {
            selectionLock++;
        }

        public void EndSelection()
        {
            if (selectionLock > 0 && --selectionLock == 0)
            {
                SelectionChanged?.Invoke(this, new SelectionChangedEventArgs(CollectionChangeAction.Refresh));
            }
        }

        public void BeginDataUpdate()
        {
            dataUpdateCount++;
        }

        public void EndDataUpdate()
        {
            if (dataUpdateCount > 0 && --dataUpdateCount == 0)
            {
                RefreshData();
            }
        }

        public void DeleteRow(int rowHandle)
        {
            if (!IsValidRowHandle(rowHandle))
            {
                return;
            }

            var row = GetRow(rowHandle);
            if (row is DataRowView view)
            {
                view.Delete();
            }
            else if (!source.IsReadOnly && !source.IsFixedSize)
            {
                source.Remove(row);
            }

            RefreshData();
        }

        public void CloseEditor()
        {
            GridControl?.EndEdit();
        }

        /// <summary>
        /// This method is internal here but public in DevExpress. It only resets each column's
        /// SortOrder and does not call RefreshData itself.
        /// </summary>
        internal void ClearSorting()
        {
            foreach (var column in Columns)
            {
                column.SortOrder = ColumnSortOrder.None;
            }
        }

        /// <summary>Writes the columns (order, width, visibility, sorting) and the filter as XML.</summary>
        public void SaveLayoutToStream(Stream stream)
        {
            // The XML holds only the filter and each column's name, field, visibility, order,
            // width and sort. It is not the DevExpress layout format, which keeps many more view
            // settings and cannot be read by RestoreLayoutFromStream here.
            var xml = new XElement("Layout",
                new XAttribute("Filter", activeFilterString),
                Columns.Select(c => new XElement("Column",
                    new XAttribute("Name", c.Name ?? string.Empty),
                    new XAttribute("FieldName", c.FieldName ?? string.Empty),
                    new XAttribute("Visible", c.Visible),
                    new XAttribute("VisibleIndex", c.VisibleIndex),
                    new XAttribute("Width", c.Width),
                    new XAttribute("SortOrder", c.SortOrder),
                    new XAttribute("SortIndex", c.SortIndex))));
            xml.Save(stream);
        }

        /// <summary>Reads a layout written by SaveLayoutToStream; columns it does not name keep their settings.</summary>
        public void RestoreLayoutFromStream(Stream stream)
        {
            var xml = XElement.Load(stream);
            if (xml.Name != "Layout")
            {
                throw new InvalidDataException("Not a grid layout.");
            }

            foreach (var element in xml.Elements("Column"))
            {
                var name = (string)element.Attribute("Name");
                var column = (string.IsNullOrEmpty(name) ? null : Columns.ColumnByName(name)) ?? Columns.ColumnByFieldName((string)element.Attribute("FieldName"));
                if (column == null)
                {
                    continue;
                }

                column.VisibleIndex = (int)element.Attribute("VisibleIndex");
                column.Visible = (bool)element.Attribute("Visible");
                column.Width = (int)element.Attribute("Width");
                column.SortIndex = (int)element.Attribute("SortIndex");
                column.SortOrder = (ColumnSortOrder)Enum.Parse(typeof(ColumnSortOrder), (string)element.Attribute("SortOrder"));
            }

            activeFilterString = (string)xml.Attribute("Filter") ?? string.Empty;
            RefreshData();
            Layout?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>Reads the rows again from the data source and filters and sorts them.</summary>
        public virtual void RefreshData()
        {
            if (dataUpdateCount > 0 || IsUpdateLocked)
            {
                return;
            }

            var focused = GetFocusedRow();
            var selected = new HashSet<object>(GetSelectedRows().Select(GetRow));
            rows.Clear();
            var evaluator = string.IsNullOrWhiteSpace(activeFilterString) ? null : new ExpressionEvaluator(properties, CriteriaOperator.Parse(activeFilterString), false);
            var visibleColumns = VisibleColumns;
            for (var index = 0; index < source.Count; index++)
            {
                if (IsRowVisible(index, evaluator, visibleColumns))
                {
                    rows.Add(index);
                }
            }

            SortRows();
            ShowRows(focused, selected);
        }

        public override void LayoutChanged()
        {
            RefreshData();
            Layout?.Invoke(this, EventArgs.Empty);
        }

        internal void OnDataSourceChanged()
        {
            var data = DataSource;
            if (data is DataTable table)
            {
                data = table.DefaultView;
            }
            else if (data is DataSet set && set.Tables.Count > 0)
            {
                // This stub has no DataMember, so a DataSet always shows its first table;
                // DevExpress picks the table named by the grid's DataMember.
                data = set.Tables[0].DefaultView;
            }
            else if (data is IListSource listSource)
            {
                data = listSource.GetList();
            }

            source = data as IList ?? (data as IEnumerable)?.Cast<object>().ToList() ?? (IList)new object[0];
            properties = data == null ? new PropertyDescriptorCollection(null) : ListBindingHelper.GetListItemProperties(data);
            if (Columns.Count == 0 && data != null)
            {
                PopulateColumns();
            }

            focusedRowHandle = InvalidRowHandle;
            DataSourceChanged?.Invoke(this, EventArgs.Empty);
            RefreshData();
        }

        protected internal virtual GridColumn CreateColumn() => new GridColumn();

        /// <summary>One visible column per property of the rows.</summary>
        internal void PopulateColumns()
        {
            foreach (PropertyDescriptor property in properties)
            {
                Columns.AddVisible(property.Name);
            }
        }

        internal object GetListSourceValue(int listSourceIndex, GridColumn column)
        {
            var row = source[listSourceIndex];
            // Every column that is not bound gets its value only from CustomUnboundColumnData.
            // Unlike DevExpress, this stub never computes a column's UnboundExpression.
            if (column.UnboundType != UnboundColumnType.Bound)
            {
                var args = new CustomColumnDataEventArgs(column, listSourceIndex, row, true);
                CustomUnboundColumnData?.Invoke(this, args);
                return args.Value;
            }

            var property = properties.Find(column.FieldName ?? string.Empty, true);
            return property == null || row == null ? null : property.GetValue(row);
        }

        internal object GetDisplayCellValue(int rowHandle, int gridColumnIndex)
        {
            var column = GridControl.Columns[gridColumnIndex].Tag as GridColumn;
            return column == null ? (this as LayoutView)?.GetCardCaption(rowHandle) : GetRowCellDisplayText(rowHandle, column);
        }

        internal virtual void OnCellPainting(DataGridViewCellPaintingEventArgs e)
        {
        }

        internal virtual void OnRowPrePaint(DataGridViewRowPrePaintEventArgs e)
        {
        }

        /// <summary>Width of the filter button at the right of the header of a filterable column bound to a field.</summary>
        internal const int FilterButtonWidth = 16;

        internal bool HasFilterButton(GridColumn column) => column != null && column.OptionsFilter.AllowFilter && column.UnboundType == UnboundColumnType.Bound
            && properties.Find(column.FieldName ?? string.Empty, false) != null;

        /// <summary>The distinct values of the column's field in all rows of the data source.</summary>
        internal IEnumerable<object> GetColumnValues(GridColumn column)
        {
            return Enumerable.Range(0, source.Count).Select(i => GetListSourceValue(i, column)).Where(v => v != null && v != DBNull.Value).Distinct();
        }

        /// <summary>Draws the filter button (a small triangle) into the header of a column that has one.</summary>
        internal virtual void OnHeaderPainting(DataGridViewCellPaintingEventArgs e)
        {
            if (!HasFilterButton(GridControl.Columns[e.ColumnIndex].Tag as GridColumn))
            {
                return;
            }

            e.Paint(e.ClipBounds, DataGridViewPaintParts.All);
            var x = e.CellBounds.Right - FilterButtonWidth + 4;
            var y = e.CellBounds.Top + e.CellBounds.Height / 2 - 2;
            e.Graphics.FillPolygon(System.Drawing.Brushes.DimGray, new[] { new System.Drawing.Point(x, y), new System.Drawing.Point(x + 8, y), new System.Drawing.Point(x + 4, y + 5) });
            e.Handled = true;
        }

        internal virtual void OnRowPostPaint(DataGridViewRowPostPaintEventArgs e)
        {
        }

        public bool IsMultiSelect => OptionsSelection.MultiSelect;

        internal virtual void OnCellMouseClick(DataGridViewCellMouseEventArgs e)
        {
        }

        internal virtual void OnCellMouseDoubleClick(DataGridViewCellMouseEventArgs e)
        {
        }

        /// <summary>A click on a column header sorts by that column alone, or turns its order round.</summary>
        internal virtual void OnColumnHeaderMouseClick(DataGridViewCellMouseEventArgs e)
        {
            // A click always replaces the whole sort with this one column, and Shift and Ctrl are
            // ignored. In DevExpress, Shift+click adds the column to the sort and Ctrl+click
            // clears its sorting.
            if (e.Button != MouseButtons.Left || GridControl.MouseUpHandled || !(GridControl.Columns[e.ColumnIndex].Tag is GridColumn column) || column.OptionsColumn.AllowSort == Utils.DefaultBoolean.False
                || (HasFilterButton(column) && e.X >= GridControl.Columns[e.ColumnIndex].Width - FilterButtonWidth))
            {
                return;
            }

            var order = column.SortOrder == ColumnSortOrder.Ascending ? ColumnSortOrder.Descending : ColumnSortOrder.Ascending;
            foreach (var other in Columns)
            {
                other.SetSort(ColumnSortOrder.None, -1);
            }

            column.SetSort(order, 0);
            RefreshData();
        }

        internal void OnGridSelectionChanged()
        {
            if (syncing || GridControl == null)
            {
                return;
            }

            var current = GridControl.CurrentCell?.RowIndex ?? -1;
            SetFocusedRowHandle(IsValidRowHandle(current) ? current : InvalidRowHandle);
            if (selectionLock == 0)
            {
                SelectionChanged?.Invoke(this, new SelectionChangedEventArgs(CollectionChangeAction.Refresh));
            }
        }

        internal void OnTopRowChanged()
        {
            TopRowChanged?.Invoke(this, EventArgs.Empty);
        }

        internal void OnColumnsChanged()
        {
            if (GridControl != null && GridControl.MainView == this)
            {
                RefreshData();
            }
        }

        private void ChangeSelection(Action change, CollectionChangeAction action)
        {
            var changing = new SelectionChangingEventArgs(action);
            SelectionChanging?.Invoke(this, changing);
            if (changing.Cancel)
            {
                return;
            }

            syncing = true;
            try
            {
                change();
            }
            finally
            {
                syncing = false;
            }

            if (selectionLock == 0)
            {
                SelectionChanged?.Invoke(this, new SelectionChangedEventArgs(action));
            }
        }

        private void SetFocusedRowHandle(int handle)
        {
            if (handle == focusedRowHandle)
            {
                return;
            }

            var previous = focusedRowHandle;
            var previousRow = GetRow(previous);
            focusedRowHandle = handle;
            if (GridControl != null && IsValidRowHandle(handle) && GridControl.ColumnCount > 0 && GridControl.CurrentCell?.RowIndex != handle)
            {
                syncing = true;
                try
                {
                    var column = GridControl.CurrentCell?.ColumnIndex ?? GridControl.Columns.Cast<DataGridViewColumn>().FirstOrDefault(c => c.Visible)?.Index ?? 0;
                    GridControl.CurrentCell = GridControl.Rows[handle].Cells[column];
                    if (!OptionsSelection.MultiSelect)
                    {
                        GridControl.ClearSelection();
                        GridControl.Rows[handle].Selected = true;
                    }
                }
                finally
                {
                    syncing = false;
                }
            }

            FocusedRowChanged?.Invoke(this, new FocusedRowChangedEventArgs(handle));
            var row = GetRow(handle);
            if (!ReferenceEquals(row, previousRow))
            {
                FocusedRowObjectChanged?.Invoke(this, new FocusedRowObjectChangedEventArgs(handle, row));
            }
        }

        private bool IsRowVisible(int index, ExpressionEvaluator evaluator, IList<GridColumn> visibleColumns)
        {
            var row = source[index];
            var visible = evaluator == null || evaluator.Fit(row);
            if (CustomRowFilter != null)
            {
                var args = new RowFilterEventArgs(visible);
                CustomRowFilter(this, args);
                if (args.Handled)
                {
                    visible = args.Visible;
                }
            }

            // The find text is matched as one substring against the formatted value of every
            // visible column, and OptionsFind is not read. In DevExpress,
            // OptionsFind.FindFilterColumns chooses which columns are searched.
            if (visible && !string.IsNullOrEmpty(findFilterText))
            {
                visible = visibleColumns.Any(c => FormatValue(c, index).IndexOf(findFilterText, StringComparison.CurrentCultureIgnoreCase) >= 0);
            }

            return visible;
        }

        private string FormatValue(GridColumn column, int listSourceIndex)
        {
            var value = GetListSourceValue(listSourceIndex, column);
            return column.DisplayFormat.GetDisplayText(value);
        }

        private void SortRows()
        {
            var sorted = SortedColumns;
            if (sorted.Count == 0)
            {
                return;
            }

            StartSorting?.Invoke(this, EventArgs.Empty);
            var keys = rows.ToDictionary(r => r, r => sorted.Select(c => c.SortMode == ColumnSortMode.DisplayText ? FormatValue(c, r) : GetListSourceValue(r, c)).ToArray());
            var ordered = rows.OrderBy(r => r, Comparer<int>.Create((a, b) =>
            {
                for (var i = 0; i < sorted.Count; i++)
                {
                    var result = CompareValues(keys[a][i], keys[b][i]);
                    if (result != 0)
                    {
                        return sorted[i].SortOrder == ColumnSortOrder.Descending ? -result : result;
                    }
                }

                return a.CompareTo(b);
            })).ToList();
            rows.Clear();
            rows.AddRange(ordered);
        }

        private static int CompareValues(object x, object y)
        {
            x = x == DBNull.Value ? null : x;
            y = y == DBNull.Value ? null : y;
            if (x == null || y == null)
            {
                return x == null ? (y == null ? 0 : -1) : 1;
            }

            if (x is string sx && y is string sy)
            {
                return string.Compare(sx, sy, StringComparison.CurrentCultureIgnoreCase);
            }

            if (x.GetType() == y.GetType() && x is IComparable comparable)
            {
                return comparable.CompareTo(y);
            }

            if (x is IConvertible && y is IConvertible && !(x is string) && !(y is string))
            {
                try
                {
                    return Convert.ToDecimal(x, CultureInfo.InvariantCulture).CompareTo(Convert.ToDecimal(y, CultureInfo.InvariantCulture));
                }
                catch (Exception ex) when (ex is FormatException || ex is InvalidCastException || ex is OverflowException)
                {
                }
            }

            return string.Compare(Convert.ToString(x, CultureInfo.CurrentCulture), Convert.ToString(y, CultureInfo.CurrentCulture), StringComparison.CurrentCultureIgnoreCase);
        }

        /// <summary>Puts the visible columns and the row count into the DataGridView and focuses the row that had focus.</summary>
        private void ShowRows(object focused, HashSet<object> selected)
        {
            var grid = GridControl;
            if (grid == null || grid.MainView != this)
            {
                focusedRowHandle = focused == null ? (rows.Count > 0 ? 0 : InvalidRowHandle) : FindRow(focused);
                return;
            }

            syncing = true;
            try
            {
                var visible = VisibleColumns;
                if (!grid.Columns.Cast<DataGridViewColumn>().Select(c => c.Tag).SequenceEqual(visible))
                {
                    grid.Columns.Clear();
                    foreach (var column in visible)
                    {
                        // Every view, card and tile views included, is drawn as rows of plain text
                        // cells. DevExpress draws a LayoutView as cards and a TileView as tiles.
                        var gridColumn = new DataGridViewTextBoxColumn
                        {
                            Name = column.Name ?? column.FieldName,
                            HeaderText = column.Caption ?? column.FieldName,
                            Width = Math.Max(column.Width, 5),
                            Tag = column,
                            SortMode = DataGridViewColumnSortMode.Programmatic,
                        };
                        grid.Columns.Add(gridColumn);
                    }
                }

                foreach (DataGridViewColumn gridColumn in grid.Columns)
                {
                    var column = (GridColumn)gridColumn.Tag;
                    gridColumn.HeaderCell.SortGlyphDirection = column.SortOrder == ColumnSortOrder.Ascending ? SortOrder.Ascending
                        : column.SortOrder == ColumnSortOrder.Descending ? SortOrder.Descending : SortOrder.None;
                }

                // Cards whose fields are all hidden still show, with their captions in one column.
                if (visible.Count == 0 && grid.ColumnCount == 0 && this is LayoutView)
                    grid.Columns.Add(new DataGridViewTextBoxColumn { AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, SortMode = DataGridViewColumnSortMode.NotSortable });

                grid.MultiSelect = OptionsSelection.MultiSelect;
                grid.Rows.Clear();
                if (grid.ColumnCount > 0 && rows.Count > 0)
                {
                    grid.Rows.Add(rows.Count);
                }

                grid.ClearSelection();
                for (var handle = 0; handle < rows.Count && selected.Count > 0; handle++)
                {
                    if (selected.Contains(source[rows[handle]]))
                    {
                        grid.Rows[handle].Selected = true;
                    }
                }
            }
            finally
            {
                syncing = false;
            }

            grid.UpdateScrollBars();
            var previous = focusedRowHandle;
            focusedRowHandle = InvalidRowHandle;
            var handleOfFocused = focused == null ? InvalidRowHandle : FindRow(focused);
            SetFocusedRowHandle(handleOfFocused != InvalidRowHandle ? handleOfFocused : rows.Count > 0 ? Math.Min(Math.Max(previous, 0), rows.Count - 1) : InvalidRowHandle);
            grid.Invalidate();
        }
    }
}
