/*
 * Prepares pivot grid data for export. GetSelectedDataForExport collects the distinct values of
 * one dimension over the records behind the selected rows, or behind the focused row when nothing
 * is selected. It returns them with the dimension's caption and BrowseGuid.
 * GetDataTableForExcelExport copies the grid's DataTable and keeps only the columns of the
 * dimensions and measures the manager returns, captioned for display.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace Nortavex.Controls.Pivot.PivotGrid.Helpers
{
    internal static class ExportHelper
    {
        public static SelectedDataForExport GetSelectedDataForExport(string dimensionKey,
            PivotGridControlManager pivotGridControlManager, ExtendPivotGridControl pivotGridControl)
        {
            // Single throws when no dimension, or more than one, has this name.
            var dimension = pivotGridControlManager.GetDimensions(false)
                .Single(x => x.Name == dimensionKey);

            var selection = pivotGridControl.Cells.Selection;
            // A set, so records sharing a dimension value add it once.
            var items = new HashSet<object>();
            if (!selection.IsEmpty)
            {
                // Rows run from Top up to, but not including, Bottom. Only the cell in column 0 of
                // each row is read, and its drill-down records stand for the whole row.
                for (var i = selection.Top; i < selection.Bottom; i++)
                {
                    var cellInfo = pivotGridControl.Cells.GetCellInfo(0, i);

                    //Count records only for cell which measures
                    if (cellInfo.RowValueType == DevExpress.XtraPivotGrid.PivotGridValueType.Value)
                    {
                        foreach (DevExpress.XtraPivotGrid.PivotDrillDownDataRow drillDownDataRow in cellInfo.CreateDrillDownDataSource())
                        {
                            var v = drillDownDataRow[dimension.Name];
                            items.Add(v);
                        }
                    }
                }
            }
            else
            {
                var focusedCellInfo = pivotGridControl.Cells.GetFocusedCellInfo();
                // The focused cell supplies only the row; its records are read from column 0, as
                // in the selection branch.
                var cellInfo = pivotGridControl.Cells.GetCellInfo(0, focusedCellInfo.RowIndex);

                //Count records only for cell which measures
                if (cellInfo.RowValueType == DevExpress.XtraPivotGrid.PivotGridValueType.Value)
                {
                    foreach (DevExpress.XtraPivotGrid.PivotDrillDownDataRow drillDownDataRow in cellInfo.CreateDrillDownDataSource())
                    {
                        var v = drillDownDataRow[dimension.Name];
                        items.Add(v);
                    }
                }
            }

            return new SelectedDataForExport
            {
                Caption = dimension.Caption,
                BrowseGuid = dimension.BrowseGuid,
                Items = items
            };
        }

        public static DataTable GetDataTableForExcelExport(PivotGridControlManager pivotGridControlManager,
            ExtendPivotGridControl pivotGridControl)
        {
            // The source must be a DataTable or the cast throws. Working on a copy keeps the
            // caption changes and column removals out of the grid's own table.
            var dataTable = ((DataTable) pivotGridControl.DataSource).Copy();

            var dimensions = pivotGridControlManager.GetDimensions(true)
                .Select(x => new {x.Caption, Name = x.FieldName});
            var measures = pivotGridControlManager.GetMeasures(true)
                .Select(x => new {x.Caption, x.Name});

            // Union compares the anonymous objects by value, so a caption and name pair listed
            // twice yields one entry.
            var union = dimensions.Union(measures);

            var dataColumns = new List<DataColumn>();
            foreach (var obj in union)
            {
                // A name with no column in the table makes the indexer return null, and the
                // caption assignment then throws.
                var dataColumn = dataTable.Columns[obj.Name];
                dataColumn.Caption = obj.Caption;
                dataColumns.Add(dataColumn);
            }

            // The columns are copied to a list first, because removing from Columns while
            // enumerating it would throw.
            var remove = dataTable.Columns.Cast<DataColumn>().ToList();
            foreach (var dataColumn in remove)
            {
                if (!dataColumns.Contains(dataColumn))
                {
                    dataTable.Columns.Remove(dataColumn);
                }
            }

            return dataTable;
        }
    }
}
