// Stand-in for DevExpress.XtraMap (no registry serves DevExpress): a map control that loads no
// tiles. Its vector layers make pushpins from their data adapter's rows (latitude, longitude,
// text and attribute mappings); the control draws them on a plain background, projected
// (Web Mercator) around the centre of the fitted view at the zoom level, and raises
// MapItemClick for a click on a pin. The tile layer and its provider only keep their settings.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace DevExpress.XtraMap
{
    public class MapControl : Control
    {
        private const int PinRadius = 6;
        private const double TileSize = 256;

        private double zoomLevel = 1;
        private GeoPoint center = new GeoPoint(0, 0);

        public MapControl()
        {
            DoubleBuffered = true;
            BackColor = Color.FromArgb(232, 236, 240);
            Layers = new LayerCollection(this);
        }

        public event MapItemClickEventHandler MapItemClick;

        public LayerCollection Layers { get; }

        /// <summary>
        /// The stub never reads this flag, so zoom and centre changes always jump at once; in
        /// DevExpress, true animates them.
        /// </summary>
        public bool EnableAnimation { get; set; } = true;

        public double MinZoomLevel { get; set; } = 1;

        public double MaxZoomLevel { get; set; } = 20;

        /// <summary>
        /// The stub shows no tooltips, so this controller and a layer's ToolTipPattern are only
        /// stored; DevExpress shows a tooltip for the item under the mouse, with its text built
        /// from the pattern.
        /// </summary>
        public DevExpress.Utils.ToolTipController ToolTipController { get; set; }

        public GeoPoint CenterPoint
        {
            get => center;
            set
            {
                center = value;
                Invalidate();
            }
        }

        /// <summary>Kept between MinZoomLevel and MaxZoomLevel.</summary>
        public double ZoomLevel
        {
            get => zoomLevel;
            set
            {
                zoomLevel = Math.Max(MinZoomLevel, Math.Min(MaxZoomLevel, value));
                Invalidate();
            }
        }

        /// <summary>
        /// Setting ZoomLevel directly leaves clusters as they were, and so does ZoomToFit; only
        /// this method re-runs each vector layer's clusterer at the new level. DevExpress
        /// reclusters on any change of zoom.
        /// </summary>
        public void Zoom(double level)
        {
            ZoomLevel = level;
            foreach (var layer in Layers.OfType<VectorItemsLayer>())
            {
                layer.Data?.Clusterer?.Clusterize(layer.Data.SourceItems, new MapViewport(ZoomLevel), false);
            }
        }

        /// <summary>Centres the items and takes the highest zoom at which all of them fit, the
        /// padding factor (a share of the size) kept free around them.</summary>
        public void ZoomToFit(IEnumerable<MapItem> items, double paddingFactor)
        {
            var points = items.OfType<MapPushpin>().Select(p => p.Location).ToList();
            if (points.Count == 0)
            {
                return;
            }

            var minX = points.Min(p => X(p.Longitude, 0));
            var maxX = points.Max(p => X(p.Longitude, 0));
            var minY = points.Min(p => Y(p.Latitude, 0));
            var maxY = points.Max(p => Y(p.Latitude, 0));
            CenterPoint = new GeoPoint(Latitude((minY + maxY) / 2), (minX + maxX) / 2 / TileSize * 360 - 180);
            var width = Math.Max(1, ClientSize.Width * (1 - paddingFactor));
            var height = Math.Max(1, ClientSize.Height * (1 - paddingFactor));
            var zoomX = maxX > minX ? Math.Log(width / (maxX - minX), 2) : MaxZoomLevel;
            var zoomY = maxY > minY ? Math.Log(height / (maxY - minY), 2) : MaxZoomLevel;
            ZoomLevel = Math.Min(zoomX, zoomY);
        }

        /// <summary>Where a geographic point is drawn in the control.</summary>
        public Point GeoToScreenPoint(GeoPoint point)
        {
            var x = X(point.Longitude, zoomLevel) - X(center.Longitude, zoomLevel) + ClientSize.Width / 2.0;
            var y = Y(point.Latitude, zoomLevel) - Y(center.Latitude, zoomLevel) + ClientSize.Height / 2.0;
            return new Point((int)Math.Round(x), (int)Math.Round(y));
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            foreach (var layer in Layers.OfType<VectorItemsLayer>())
            {
                foreach (var pin in layer.ShownItems.OfType<MapPushpin>())
                {
                    var p = GeoToScreenPoint(pin.Location);
                    var selected = layer.SelectedItem == pin;
                    e.Graphics.FillEllipse(selected ? Brushes.OrangeRed : Brushes.SteelBlue, p.X - PinRadius, p.Y - PinRadius, PinRadius * 2, PinRadius * 2);
                    TextRenderer.DrawText(e.Graphics, pin.Text, Font, new Point(p.X + PinRadius + 2, p.Y - Font.Height / 2), ForeColor);
                }
            }
        }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            foreach (var layer in Layers.OfType<VectorItemsLayer>())
            {
                var pin = layer.ShownItems.OfType<MapPushpin>().LastOrDefault(p =>
                {
                    var point = GeoToScreenPoint(p.Location);
                    return Math.Abs(point.X - e.X) <= PinRadius && Math.Abs(point.Y - e.Y) <= PinRadius;
                });
                if (pin != null)
                {
                    MapItemClick?.Invoke(this, new MapItemClickEventArgs(pin, e));
                    return;
                }
            }
        }

        private static double X(double longitude, double zoom)
        {
            return (longitude + 180) / 360 * TileSize * Math.Pow(2, zoom);
        }

        private static double Y(double latitude, double zoom)
        {
            var sin = Math.Sin(Math.Max(-85, Math.Min(85, latitude)) * Math.PI / 180);
            return (0.5 - Math.Log((1 + sin) / (1 - sin)) / (4 * Math.PI)) * TileSize * Math.Pow(2, zoom);
        }

        private static double Latitude(double y)
        {
            var n = Math.PI - 2 * Math.PI * y / TileSize;
            return 180 / Math.PI * Math.Atan(Math.Sinh(n));
        }
    }

    public class LayerCollection : Collection<LayerBase>
    {
        private readonly MapControl map;

        internal LayerCollection(MapControl map)
        {
            this.map = map;
        }

        protected override void InsertItem(int index, LayerBase item)
        {
            base.InsertItem(index, item);
            item.Map = map;
            item.OnAdded();
        }
    }

    public abstract class LayerBase
    {
        public MapControl Map { get; internal set; }

        internal virtual void OnAdded()
        {
        }
    }

    /// <summary>A tile layer; the stand-in loads no tiles, so Error is never raised.</summary>
    public class ImageLayer : LayerBase
    {
        public event MapErrorEventHandler Error;

        public OpenStreetMapDataProvider DataProvider { get; set; }
    }

    public class OpenStreetMapDataProvider
    {
        public event MapWebRequestEventHandler WebRequest;

        public string TileUriTemplate { get; set; }

        public string[] Subdomains { get; set; }
    }

    /// <summary>The pins of an adapter, drawn on the map; DataLoaded follows the adapter's load.</summary>
    public class VectorItemsLayer : LayerBase
    {
        private IMapDataAdapter data;

        public event DataLoadedEventHandler DataLoaded;

        public IMapDataAdapter Data
        {
            get => data;
            set
            {
                data = value;
                if (Map != null)
                {
                    OnAdded();
                }
            }
        }

        public string ToolTipPattern { get; set; }

        /// <summary>
        /// A click in this stub only raises MapItemClick and never sets SelectedItem, so a pin is
        /// drawn as selected only when code assigns it here; DevExpress selects an item when it is
        /// clicked.
        /// </summary>
        public MapItem SelectedItem { get; set; }

        /// <summary>The items drawn: the clusterer's result when there is one.</summary>
        internal IEnumerable<MapItem> ShownItems => data?.Items ?? Enumerable.Empty<MapItem>();

        internal override void OnAdded()
        {
            if (data == null)
            {
                return;
            }

            data.Load();
            DataLoaded?.Invoke(this, new DataLoadedEventArgs());
            Map.Invalidate();
        }
    }

    public interface IMapDataAdapter
    {
        bool IsReady { get; }

        /// <summary>The items shown: the clusterer's items, else those made from the data.</summary>
        MapItemCollection Items { get; }

        IEnumerable<MapItem> SourceItems { get; }

        IClusterer Clusterer { get; set; }

        void Load();

        void OnClustered();
    }

    public class ListSourceDataAdapter : IMapDataAdapter
    {
        private readonly List<MapItem> sourceItems = new List<MapItem>();
        private IClusterer clusterer;

        public object DataSource { get; set; }

        public MapItemMappingInfo Mappings { get; } = new MapItemMappingInfo();

        public List<MapItemAttributeMapping> AttributeMappings { get; } = new List<MapItemAttributeMapping>();

        /// <summary>
        /// The stub never reads this value, and Load always makes a MapPushpin of each row;
        /// DevExpress makes items of the given type.
        /// </summary>
        public MapItemType DefaultMapItemType { get; set; }

        public bool IsReady { get; private set; }

        public MapItemCollection Items => clusterer != null && !clusterer.IsBusy && clusterer.Items != null ? clusterer.Items : Own();

        public IEnumerable<MapItem> SourceItems => sourceItems;

        public IClusterer Clusterer
        {
            get => clusterer;
            set
            {
                clusterer = value;
                clusterer?.SetOwner(this);
            }
        }

        /// <summary>Makes a pushpin of each row: location, text and attributes from the mappings.</summary>
        public void Load()
        {
            sourceItems.Clear();
            var rows = DataSource is IListSource source ? source.GetList() : DataSource as IEnumerable;
            foreach (var row in rows ?? new object[0])
            {
                var properties = TypeDescriptor.GetProperties(row);
                object Read(string member) => string.IsNullOrEmpty(member) ? null : properties.Find(member, true)?.GetValue(row);
                var pin = new MapPushpin
                {
                    Location = new GeoPoint(Convert.ToDouble(Read(Mappings.Latitude) ?? 0.0), Convert.ToDouble(Read(Mappings.Longitude) ?? 0.0)),
                    Text = Read(Mappings.Text)?.ToString(),
                };
                foreach (var mapping in AttributeMappings)
                {
                    pin.Attributes.Add(new MapItemAttribute { Name = mapping.Name, Value = Read(mapping.Member) });
                }

                sourceItems.Add(pin);
            }

            IsReady = true;
        }

        public void OnClustered()
        {
        }

        private MapItemCollection Own()
        {
            var items = new MapItemCollection(this);
            items.AddRange(sourceItems);
            return items;
        }
    }

    public class MapItemMappingInfo
    {
        public string Latitude { get; set; }

        public string Longitude { get; set; }

        public string Text { get; set; }
    }

    public class MapItemAttributeMapping
    {
        public string Member { get; set; }

        public string Name { get; set; }
    }

    public enum MapItemType
    {
        Unknown,
        Pushpin,
    }

    public struct GeoPoint
    {
        public GeoPoint(double latitude, double longitude)
        {
            Latitude = latitude;
            Longitude = longitude;
        }

        public double Latitude { get; set; }

        public double Longitude { get; set; }
    }

    public abstract class MapItem
    {
        public MapItemAttributeCollection Attributes { get; } = new MapItemAttributeCollection();
    }

    public class MapPushpin : MapItem
    {
        public GeoPoint Location { get; set; }

        public string Text { get; set; }
    }

    public class MapItemAttribute
    {
        public string Name { get; set; }

        public object Value { get; set; }
    }

    public class MapItemAttributeCollection : List<MapItemAttribute>
    {
        /// <summary>The attribute of that name, or null.</summary>
        public MapItemAttribute this[string name] => this.FirstOrDefault(a => a.Name == name);
    }

    public class MapItemCollection : List<MapItem>
    {
        public MapItemCollection(IMapDataAdapter owner)
        {
            Owner = owner;
        }

        public IMapDataAdapter Owner { get; }
    }

    public class MapViewport
    {
        public MapViewport(double zoomLevel)
        {
            ZoomLevel = zoomLevel;
        }

        public double ZoomLevel { get; }
    }

    public interface IClusterer
    {
        bool IsBusy { get; }

        MapItemCollection Items { get; }

        void Clusterize(IEnumerable<MapItem> sourceItems, MapViewport viewport, bool sourceChanged);

        void SetOwner(IMapDataAdapter owner);
    }

    /// <summary>Joins pins closer than StepInPixels at the viewport's zoom into one pin at their
    /// mean location, its text the number of pins joined.</summary>
    public class DistanceBasedClusterer : IClusterer
    {
        private IMapDataAdapter owner;

        public int StepInPixels { get; set; } = 40;

        public bool IsBusy => false;

        public MapItemCollection Items { get; private set; }

        public void Clusterize(IEnumerable<MapItem> sourceItems, MapViewport viewport, bool sourceChanged)
        {
            var scale = 256 * Math.Pow(2, viewport.ZoomLevel) / 360;
            var cell = StepInPixels / scale;
            var result = new MapItemCollection(owner);
            // Pins are grouped by fixed grid cells of StepInPixels / scale degrees, not by the
            // distance between pins. At zoom 1 the scale is 256 * 2 / 360 ≈ 1.42, so a cell is
            // about 28.1 degrees wide, and two pins just either side of a cell edge stay apart
            // however close they are. DevExpress joins items by their pixel distance.
            foreach (var group in sourceItems.OfType<MapPushpin>().GroupBy(p => (Math.Floor(p.Location.Latitude / cell), Math.Floor(p.Location.Longitude / cell))))
            {
                var pins = group.ToList();
                result.Add(pins.Count == 1 ? pins[0] : new MapPushpin
                {
                    Location = new GeoPoint(pins.Average(p => p.Location.Latitude), pins.Average(p => p.Location.Longitude)),
                    Text = pins.Count.ToString(),
                });
            }

            Items = result;
            owner?.OnClustered();
        }

        public void SetOwner(IMapDataAdapter owner)
        {
            this.owner = owner;
        }
    }

    public delegate void MapItemClickEventHandler(object sender, MapItemClickEventArgs e);

    public class MapItemClickEventArgs : EventArgs
    {
        public MapItemClickEventArgs(MapItem item, MouseEventArgs mouseArgs)
        {
            Item = item;
            MouseArgs = mouseArgs;
        }

        public MapItem Item { get; }

        public MouseEventArgs MouseArgs { get; }
    }

    public delegate void MapErrorEventHandler(object sender, MapErrorEventArgs e);

    public class MapErrorEventArgs : EventArgs
    {
        public MapErrorEventArgs(Exception exception)
        {
            Exception = exception;
        }

        public Exception Exception { get; }
    }

    public delegate void MapWebRequestEventHandler(object sender, MapWebRequestEventArgs e);

    public class MapWebRequestEventArgs : EventArgs
    {
        public string UserAgent { get; set; }

        public string Referer { get; set; }
    }

    public delegate void DataLoadedEventHandler(object sender, DataLoadedEventArgs e);

    public class DataLoadedEventArgs : EventArgs
    {
    }
}
