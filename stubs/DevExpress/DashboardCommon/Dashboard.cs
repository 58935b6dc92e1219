// Stand-in for DevExpress.DashboardCommon (no registry serves DevExpress): a dashboard's items
// (grid, chart, pie, gauge) and object data sources, saved to and loaded from XML (names,
// captions, data source of each item, grid columns, chart panes and series, gauges). DataLoading
// asks the caller for each data source's data.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using DevExpress.DashboardCommon.Native;
using DevExpress.DataAccess;

namespace DevExpress.DashboardCommon
{
    /// <summary>
    /// Holds a dashboard's title, items and data sources. Each insert, removal or clear of the item
    /// collection is reported through ItemCollectionChanged. LoadData raises DataLoading with one
    /// shared argument and returns whatever Data the last handler set, or null when no handler is
    /// attached. Saving and loading XML go through DashboardXmlSerializer.
    /// </summary>
    public class Dashboard : IDisposable
    {
        public Dashboard()
        {
            Items = new DashboardItemCollection(this);
        }

        public event DashboardDataLoadingEventHandler DataLoading;

        public event EventHandler<NotifyingCollectionChangedEventArgs<DashboardItem>> ItemCollectionChanged;

        public DashboardTitle Title { get; } = new DashboardTitle();

        public DashboardItemCollection Items { get; }

        public DataSourceCollection DataSources { get; } = new DataSourceCollection();

        public void LoadFromXml(Stream stream)
        {
            DashboardXmlSerializer.Load(this, stream);
        }

        public void SaveToXml(Stream stream)
        {
            DashboardXmlSerializer.Save(this, stream);
        }

        /// <summary>Asks the DataLoading handlers for the data of a data source.</summary>
        public object LoadData(IDashboardDataSource dataSource)
        {
            var e = new DashboardDataLoadingEventArgs(dataSource);
            DataLoading?.Invoke(this, e);
            return e.Data;
        }

        public void Dispose()
        {
        }

        internal void OnItemsChanged(IEnumerable<DashboardItem> added, IEnumerable<DashboardItem> removed)
        {
            ItemCollectionChanged?.Invoke(this, new NotifyingCollectionChangedEventArgs<DashboardItem>(added, removed));
        }
    }

    public class DashboardTitle
    {
        public bool Visible { get; set; } = true;

        public string Text { get; set; }
    }

    public class DashboardItemCollection : Collection<DashboardItem>
    {
        private readonly Dashboard dashboard;

        internal DashboardItemCollection(Dashboard dashboard)
        {
            this.dashboard = dashboard;
        }

        protected override void InsertItem(int index, DashboardItem item)
        {
            base.InsertItem(index, item);
            dashboard.OnItemsChanged(new[] { item }, new DashboardItem[0]);
        }

        protected override void RemoveItem(int index)
        {
            var item = this[index];
            base.RemoveItem(index);
            dashboard.OnItemsChanged(new DashboardItem[0], new[] { item });
        }

        protected override void ClearItems()
        {
            var removed = this.ToArray();
            base.ClearItems();
            dashboard.OnItemsChanged(new DashboardItem[0], removed);
        }
    }

    public interface IDashboardDataSource
    {
        string Name { get; set; }

        string ComponentName { get; set; }
    }

    public class DashboardObjectDataSource : IDashboardDataSource
    {
        public DashboardObjectDataSource()
        {
        }

        public DashboardObjectDataSource(string name)
        {
            Name = name;
        }

        public string Name { get; set; }

        public string ComponentName { get; set; }
    }

    public class DataSourceCollection : Collection<IDashboardDataSource>
    {
        public bool ContainsName(string name)
        {
            return this.Any(d => d.Name == name);
        }

        public IDashboardDataSource FindByComponentName(string componentName)
        {
            return this.FirstOrDefault(d => d.ComponentName == componentName);
        }
    }

    public abstract class DashboardItem
    {
        public string ComponentName { get; set; }

        public string Name { get; set; }
    }

    public abstract class DataDashboardItem : DashboardItem
    {
        public IDashboardDataSource DataSource { get; set; }
    }

    public class GridDashboardItem : DataDashboardItem
    {
        public List<GridColumnBase> Columns { get; } = new List<GridColumnBase>();
    }

    public class GridColumnBase
    {
        public string Name { get; set; }

        /// <summary>The data member the column shows.</summary>
        public string DataMember { get; set; }
    }

    public class ChartDashboardItem : DataDashboardItem
    {
        public List<ChartPane> Panes { get; } = new List<ChartPane>();
    }

    public class ChartPane
    {
        public ChartAxisY PrimaryAxisY { get; set; } = new ChartAxisY();

        public ChartAxisY SecondaryAxisY { get; set; }

        public List<ChartSeries> Series { get; } = new List<ChartSeries>();
    }

    public class ChartAxisY
    {
        public string Title { get; set; }
    }

    public class ChartSeries
    {
        public string Name { get; set; }
    }

    public class PieDashboardItem : DataDashboardItem
    {
    }

    public class GaugeDashboardItem : DataDashboardItem
    {
        public List<Gauge> Gauges { get; } = new List<Gauge>();
    }

    public class Gauge
    {
        public string Name { get; set; }
    }

    public delegate void DashboardDataLoadingEventHandler(object sender, DashboardDataLoadingEventArgs e);

    public class DashboardDataLoadingEventArgs : EventArgs
    {
        public DashboardDataLoadingEventArgs(IDashboardDataSource dataSource)
        {
            DataSource = dataSource;
        }

        public IDashboardDataSource DataSource { get; }

        /// <summary>The data the handler supplies (a DataTable or a list).</summary>
        public object Data { get; set; }
    }
}
