using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Nortavex.Controls.Pivot.Extensions;
using Nortavex.Controls.Pivot.PivotGrid;

namespace Nortavex.Controls.Pivot.Helpers
{
    internal static class PopupFormHelper
    {
        /// <summary>
        /// Shows the exported item values as a single "Id" column in a modal grid and disposes the
        /// form after it closes.
        /// </summary>
        public static void ShowExportDataFrom(ExportDataEventArgs eventArgs)
        {
            Form form = new Form
            {
                Text = eventArgs.Caption,
                Bounds = new Rectangle(100, 100, 500, 400),
                StartPosition = FormStartPosition.CenterParent,
                ShowInTaskbar = false,
                FormBorderStyle = FormBorderStyle.SizableToolWindow,
            };

            var dataTable = new DataTable();
            dataTable.Columns.Add("Id");
            foreach (var item in eventArgs.Items)
            {
                var row = dataTable.NewRow();
                row[0] = item;
                dataTable.Rows.Add(row);
            }

            DataGridView dataGridView = new DataGridView
            {
                Parent = form,
                Dock = DockStyle.Fill,
                DataSource = dataTable
            };

            form.ShowDialog();
            form.Dispose();
        }

        /// <summary>
        /// Shows drill-down rows in a modal, read-only grid; columns of fields that are not visible
        /// are hidden.
        /// </summary>
        public static void ShowDrilldownFrom(DataTable dataTable, List<DimensionSetting> dimensions, List<MeasureSetting> measures, string caption)
        {
            Form form = new Form
            {
                Text = caption,
                Bounds = new Rectangle(100, 100, 500, 400),
                StartPosition = FormStartPosition.CenterParent,
                ShowInTaskbar = false,
                FormBorderStyle = FormBorderStyle.SizableToolWindow,
            };

            DataGridView dataGridView = new DataGridView
            {
                Parent = form,
                Dock = DockStyle.Fill,
                DataSource = dataTable,
                AllowUserToAddRows = false,
                AllowUserToDeleteRows = false
            };

            // Union removes only pairs that are exactly equal. If the same FieldName appears with
            // a different caption, the first caption (the dimension's) is used.
            var headerTexts = dimensions.Where(x => x.Visible).Select(x => new { x.FieldName, x.Caption })
                .Union(measures.Where(x => x.Visible).Select(x => new { FieldName = x.Name, x.Caption }))
                .GroupBy(x => x.FieldName)
                .ToDictionary(g => g.Key, g => g.First().Caption);

            foreach (DataGridViewColumn column in dataGridView.Columns)
            {
                // Column names come from the DataTable column names, which are the SQL aliases, so
                // a column only gets a caption when its alias matches a FieldName or measure Name.
                if (!headerTexts.ContainsKey(column.Name))
                {
                    //Hide columns not set as visible in setup.
                    column.Visible = false;
                    continue;
                }

                //Since the names in the datatable is the sql field name customized for the grid, we rename the headertext to the wanted caption of the dimension/measure
                //IE: If the aggregation function for szDebtorPartnerName is set to "count distinct" the sql field becomes (COUNT DISTINCT(szDebtorPartnerName)) to prevent duplicate names, but we revert it back to original caption here.
                column.HeaderText = headerTexts[column.Name];
            }

            form.ShowDialog();
            form.Dispose();
        }
    }
}
