// Stand-in for DevExpress.DashboardCommon.Native (no registry serves DevExpress): writes a
// dashboard's data sources and items to XML and reads them back.
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace DevExpress.DashboardCommon.Native
{
    /// <summary>
    /// Writes the title, the object data sources and the items as one XML tree, each item as a
    /// Grid, Chart, Pie or Gauge element that carries its columns, panes and series, or gauges.
    /// Load first clears the dashboard's items and data sources and then rebuilds them, skipping
    /// item elements with any other name. Each item's DataSource attribute is matched to a data
    /// source by component name first, then by name.
    /// </summary>
    public static class DashboardXmlSerializer
    {
        public static void Save(Dashboard dashboard, Stream stream)
        {
            var root = new XElement(
                "Dashboard",
                new XElement("Title", new XAttribute("Visible", dashboard.Title.Visible), new XAttribute("Text", dashboard.Title.Text ?? string.Empty)),
                new XElement("DataSources", dashboard.DataSources.Select(d => new XElement(
                    "ObjectDataSource", new XAttribute("ComponentName", d.ComponentName ?? string.Empty), new XAttribute("Name", d.Name ?? string.Empty)))),
                new XElement("Items", dashboard.Items.Select(SaveItem)));
            root.Save(stream);
        }

        public static void Load(Dashboard dashboard, Stream stream)
        {
            var root = XElement.Load(stream);
            dashboard.Items.Clear();
            dashboard.DataSources.Clear();
            var title = root.Element("Title");
            if (title != null)
            {
                dashboard.Title.Visible = (bool?)title.Attribute("Visible") ?? true;
                dashboard.Title.Text = (string)title.Attribute("Text");
            }

            foreach (var element in root.Element("DataSources")?.Elements("ObjectDataSource") ?? Enumerable.Empty<XElement>())
            {
                dashboard.DataSources.Add(new DashboardObjectDataSource((string)element.Attribute("Name")) { ComponentName = (string)element.Attribute("ComponentName") });
            }

            foreach (var element in root.Element("Items")?.Elements() ?? Enumerable.Empty<XElement>())
            {
                var item = LoadItem(element, dashboard);
                if (item != null)
                {
                    dashboard.Items.Add(item);
                }
            }
        }

        private static XElement SaveItem(DashboardItem item)
        {
            var element = new XElement(item is GridDashboardItem ? "Grid" : item is ChartDashboardItem ? "Chart" : item is PieDashboardItem ? "Pie" : "Gauge");
            element.Add(new XAttribute("ComponentName", item.ComponentName ?? string.Empty), new XAttribute("Name", item.Name ?? string.Empty));
            if (item is DataDashboardItem data && data.DataSource != null)
            {
                element.Add(new XAttribute("DataSource", data.DataSource.ComponentName ?? data.DataSource.Name ?? string.Empty));
            }

            switch (item)
            {
                case GridDashboardItem grid:
                    element.Add(grid.Columns.Select(c => new XElement("GridColumn", new XAttribute("Name", c.Name ?? string.Empty), new XAttribute("DataMember", c.DataMember ?? string.Empty))));
                    break;
                case ChartDashboardItem chart:
                    element.Add(chart.Panes.Select(p => new XElement(
                        "Pane",
                        new XAttribute("AxisY", p.PrimaryAxisY?.Title ?? string.Empty),
                        p.SecondaryAxisY == null ? null : new XAttribute("SecondaryAxisY", p.SecondaryAxisY.Title ?? string.Empty),
                        p.Series.Select(s => new XElement("Series", new XAttribute("Name", s.Name ?? string.Empty))))));
                    break;
                case GaugeDashboardItem gauge:
                    element.Add(gauge.Gauges.Select(g => new XElement("Gauge", new XAttribute("Name", g.Name ?? string.Empty))));
                    break;
            }

            return element;
        }

        private static DashboardItem LoadItem(XElement element, Dashboard dashboard)
        {
            DataDashboardItem item;
            switch (element.Name.LocalName)
            {
                case "Grid":
                    var grid = new GridDashboardItem();
                    grid.Columns.AddRange(element.Elements("GridColumn").Select(c => new GridColumnBase { Name = (string)c.Attribute("Name"), DataMember = (string)c.Attribute("DataMember") }));
                    item = grid;
                    break;
                case "Chart":
                    var chart = new ChartDashboardItem();
                    foreach (var paneElement in element.Elements("Pane"))
                    {
                        var pane = new ChartPane { PrimaryAxisY = new ChartAxisY { Title = (string)paneElement.Attribute("AxisY") } };
                        if (paneElement.Attribute("SecondaryAxisY") != null)
                        {
                            pane.SecondaryAxisY = new ChartAxisY { Title = (string)paneElement.Attribute("SecondaryAxisY") };
                        }

                        pane.Series.AddRange(paneElement.Elements("Series").Select(s => new ChartSeries { Name = (string)s.Attribute("Name") }));
                        chart.Panes.Add(pane);
                    }

                    item = chart;
                    break;
                case "Pie":
                    item = new PieDashboardItem();
                    break;
                case "Gauge":
                    var gauge = new GaugeDashboardItem();
                    gauge.Gauges.AddRange(element.Elements("Gauge").Select(g => new Gauge { Name = (string)g.Attribute("Name") }));
                    item = gauge;
                    break;
                default:
                    return null;
            }

            item.ComponentName = (string)element.Attribute("ComponentName");
            item.Name = (string)element.Attribute("Name");
            var source = (string)element.Attribute("DataSource");
            item.DataSource = dashboard.DataSources.FindByComponentName(source) ?? dashboard.DataSources.FirstOrDefault(d => d.Name == source);
            return item;
        }
    }
}
