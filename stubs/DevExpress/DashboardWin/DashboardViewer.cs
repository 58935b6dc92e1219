// Stand-in for DevExpress.DashboardWin (no registry serves DevExpress): the viewer lists its
// dashboard's items, each captioned, a grid, chart, pie or gauge item as a WinForms DataGridView
// of the data its data source's DataLoading handlers supply (the grid's columns when it names
// them). The designer lets the user add, rename and remove items and pick their data source.
// Print preview prints what the viewer shows.
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.DashboardCommon;
using DevExpress.DataAccess.Native;

namespace DevExpress.DashboardWin
{
    /// <summary>
    /// Shows a dashboard's items top to bottom, each as a captioned group box holding a read-only
    /// grid bound to its data source's data, which each reload fetches once per data source through
    /// Dashboard.LoadData. The designer control lists the items beside a property grid. It adds
    /// items named by type and count, bound to the first data source, and refreshes the list after
    /// every change. Print preview scales a snapshot of the item panel down to fit the page
    /// margins, never enlarging it.
    /// </summary>
    public class DashboardViewer : Panel
    {
        private readonly FlowLayoutPanel items = new FlowLayoutPanel { Dock = DockStyle.Fill, AutoScroll = true, FlowDirection = FlowDirection.TopDown, WrapContents = false };
        private Dashboard dashboard;

        public DashboardViewer()
        {
            Controls.Add(items);
        }

        public DataSourceOptionsContainer DataSourceOptions { get; } = new DataSourceOptionsContainer();

        public Dashboard Dashboard
        {
            get => dashboard;
            set
            {
                dashboard = value;
                ReloadData();
            }
        }

        /// <summary>Asks again for each data source's data and shows the items.</summary>
        public void ReloadData()
        {
            foreach (var old in items.Controls.Cast<Control>().ToArray())
            {
                old.Dispose();
            }

            items.Controls.Clear();
            if (dashboard == null)
            {
                return;
            }

            var data = new Dictionary<IDashboardDataSource, object>();
            foreach (var item in dashboard.Items)
            {
                var box = new GroupBox { Text = item.Name, Width = Math.Max(200, ClientSize.Width - 30), Height = 220 };
                if (item is DataDashboardItem dataItem && dataItem.DataSource != null)
                {
                    if (!data.TryGetValue(dataItem.DataSource, out var rows))
                    {
                        rows = dashboard.LoadData(dataItem.DataSource);
                        data[dataItem.DataSource] = rows;
                    }

                    var grid = new DataGridView { Dock = DockStyle.Fill, ReadOnly = true, AllowUserToAddRows = false, AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, DataSource = rows };
                    if (item is GridDashboardItem gridItem && gridItem.Columns.Any(c => !string.IsNullOrEmpty(c.DataMember)))
                    {
                        grid.AutoGenerateColumns = false;
                        foreach (var column in gridItem.Columns)
                        {
                            grid.Columns.Add(new DataGridViewTextBoxColumn { HeaderText = column.Name, DataPropertyName = column.DataMember });
                        }
                    }

                    box.Controls.Add(grid);
                }

                items.Controls.Add(box);
            }
        }

        public void ShowPrintPreview()
        {
            using (var image = new Bitmap(Math.Max(1, items.DisplayRectangle.Width), Math.Max(1, items.DisplayRectangle.Height)))
            using (var document = new PrintDocument())
            using (var preview = new PrintPreviewDialog { Document = document })
            {
                items.DrawToBitmap(image, new Rectangle(Point.Empty, image.Size));
                document.PrintPage += (s, e) =>
                {
                    var scale = Math.Min(1f, Math.Min((float)e.MarginBounds.Width / image.Width, (float)e.MarginBounds.Height / image.Height));
                    e.Graphics.DrawImage(image, e.MarginBounds.Left, e.MarginBounds.Top, image.Width * scale, image.Height * scale);
                };
                preview.ShowDialog(FindForm());
            }
        }
    }

    public class DashboardDesignerControl : SplitContainer
    {
        private readonly Dashboard dashboard;
        private readonly ListBox itemList = new ListBox { Dock = DockStyle.Fill };
        private readonly PropertyGrid properties = new PropertyGrid { Dock = DockStyle.Fill };

        public DashboardDesignerControl(Dashboard dashboard)
        {
            this.dashboard = dashboard;
            var buttons = new FlowLayoutPanel { Dock = DockStyle.Top, AutoSize = true };
            AddButton(buttons, "Grid", () => new GridDashboardItem());
            AddButton(buttons, "Chart", () => new ChartDashboardItem());
            AddButton(buttons, "Pie", () => new PieDashboardItem());
            AddButton(buttons, "Gauge", () => new GaugeDashboardItem());
            var remove = new Button { Text = "Remove", AutoSize = true };
            remove.Click += (s, e) =>
            {
                if (itemList.SelectedItem is DashboardItem item)
                {
                    dashboard.Items.Remove(item);
                    ShowItems();
                }
            };
            buttons.Controls.Add(remove);
            Panel1.Controls.Add(itemList);
            Panel1.Controls.Add(buttons);
            Panel2.Controls.Add(properties);
            itemList.DisplayMember = nameof(DashboardItem.Name);
            itemList.SelectedIndexChanged += (s, e) => properties.SelectedObject = itemList.SelectedItem;
            properties.PropertyValueChanged += (s, e) => ShowItems();
            ShowItems();
        }

        private void AddButton(Control parent, string text, Func<DataDashboardItem> create)
        {
            var button = new Button { Text = "Add " + text, AutoSize = true };
            button.Click += (s, e) =>
            {
                var item = create();
                item.Name = text + " " + (dashboard.Items.Count + 1);
                item.ComponentName = text.ToLowerInvariant() + "DashboardItem" + (dashboard.Items.Count + 1);
                item.DataSource = dashboard.DataSources.FirstOrDefault();
                dashboard.Items.Add(item);
                ShowItems();
            };
            parent.Controls.Add(button);
        }

        private void ShowItems()
        {
            var selected = itemList.SelectedItem;
            itemList.Items.Clear();
            foreach (var item in dashboard.Items)
            {
                itemList.Items.Add(item);
            }

            if (selected != null && itemList.Items.Contains(selected))
            {
                itemList.SelectedItem = selected;
            }
        }
    }
}
