// Stand-in for Microsoft Excel automation (Office is not available here): in-memory objects with
// only the members the parts call late bound.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace OfficeStandIn.Excel
{
    /// <summary>
    /// Chart objects here only keep what is set on them; nothing is drawn.
    /// </summary>
    [ComVisible(true)]
    public class Charts
    {
        /// <summary>
        /// The chart is not kept, whereas Excel adds a chart sheet to the workbook.
        /// </summary>
        public Chart Add(object before = null, object after = null, object count = null) => new Chart();
    }

    /// <summary>A chart keeps its settings; nothing is drawn.</summary>
    [ComVisible(true)]
    public class Chart
    {
        private readonly Axis category = new Axis(), value = new Axis();

        public object ChartType { get; set; }
        public bool HasTitle { get; set; }
        public bool HasLegend { get; set; }
        public ChartTitle ChartTitle { get; } = new ChartTitle();
        public Legend Legend { get; } = new Legend();
        public SeriesCollection SeriesCollection { get; } = new SeriesCollection();

        /// <summary>
        /// The source is ignored and at most one empty series is made, whereas Excel builds the
        /// series from the data.
        /// </summary>
        public void SetSourceData(object source, object plotBy = null)
        {
            if (SeriesCollection.Count == 0) SeriesCollection.NewSeries();
        }

        /// <summary>Axis 1 is the category axis, 2 the value axis.</summary>
        public Axis Axes(object type, object group = null) => System.Convert.ToInt32(type) == 1 ? category : value;

        public Chart Location(object where, object name = null) => this;
    }

    [ComVisible(true)]
    public class SeriesCollection : IEnumerable
    {
        private readonly List<Series> series = new List<Series>();
        public int Count => series.Count;
        public Series this[object index] => series[System.Convert.ToInt32(index) - 1];
        public Series NewSeries() { var s = new Series(); series.Add(s); return s; }
        public IEnumerator GetEnumerator() => series.GetEnumerator();
    }

    [ComVisible(true)]
    public class Series
    {
        public object ChartType { get; set; }
        public object Name { get; set; }
        public object AxisGroup { get; set; }
        public object MarkerStyle { get; set; }
        public object MarkerForegroundColor { get; set; }
        public object MarkerBackgroundColor { get; set; }
        public Border Border { get; } = new Border();
        public Interior Interior { get; } = new Interior();
        public Points Points { get; } = new Points();
        public void ApplyDataLabels(object type = null, object legendKey = null, object autoText = null, object hasLeaderLines = null) { }
    }

    [ComVisible(true)]
    public class Points : IEnumerable
    {
        /// <summary>
        /// Each series has exactly one point in this stub, unlike Excel, which has one per data
        /// value.
        /// </summary>
        private readonly List<Point> points = new List<Point> { new Point() };
        public int Count => points.Count;
        public Point this[object index] => points[System.Convert.ToInt32(index) - 1];
        public IEnumerator GetEnumerator() => points.GetEnumerator();
    }

    [ComVisible(true)]
    public class Point
    {
        public Interior Interior { get; } = new Interior();
    }

    [ComVisible(true)]
    public class Border
    {
        public object Color { get; set; }
        public object Weight { get; set; }
        public object LineStyle { get; set; }
    }

    [ComVisible(true)]
    public class Axis
    {
        public bool HasMajorGridlines { get; set; }
        public bool HasMinorGridlines { get; set; }
        public bool AxisBetweenCategories { get; set; }
        public bool MinimumScaleIsAuto { get; set; } = true;
        public bool MaximumScaleIsAuto { get; set; } = true;
        public bool MajorUnitIsAuto { get; set; } = true;
        public bool MinorUnitIsAuto { get; set; } = true;
        public object MinimumScale { get; set; }
        public object MaximumScale { get; set; }
        public object MajorUnit { get; set; }
        public object MinorUnit { get; set; }
    }

    [ComVisible(true)]
    public class ChartTitle
    {
        public object Text { get; set; }
        public object Caption { get; set; }
        public Font Font { get; } = new Font();
    }

    [ComVisible(true)]
    public class Legend
    {
        public object Position { get; set; }
        public Font Font { get; } = new Font();
    }
}
