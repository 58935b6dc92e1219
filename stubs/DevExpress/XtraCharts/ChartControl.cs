// Stand-in for DevExpress.XtraCharts.ChartControl (no registry serves DevExpress): a WinForms
// control that paints its series from DataSource (a DataTable, DataView or list): each series
// reads its argument and value fields; Bar views draw bars, Pie draws slices, the others draw
// lines with points. Arguments share one axis in the order they first appear; a legend names the
// series (LegendTextPattern, {S}: the series name).
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;

namespace DevExpress.XtraCharts
{
    public class ChartControl : Control, ISupportInitialize
    {
        private static readonly Color[] Palette = { Color.SteelBlue, Color.IndianRed, Color.SeaGreen, Color.DarkOrange, Color.MediumPurple, Color.Goldenrod };
        private object dataSource;

        public ChartControl()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
            BackColor = Color.White;
            Series = new SeriesCollection(this);
        }

        public object DataSource
        {
            get => dataSource;
            set
            {
                dataSource = value;
                Invalidate();
            }
        }

        public SeriesCollection Series { get; }

        public Series[] SeriesSerializable
        {
            get => Series.ToArray();
            set
            {
                Series.Clear();
                foreach (var series in value ?? new Series[0])
                {
                    Series.Add(series);
                }
            }
        }

        public Legend Legend { get; } = new Legend();

        /// <summary>The axes of the bar, line and area views (null when the first series is a pie).</summary>
        public Diagram Diagram => Series.Count > 0 && Series[0].View == ViewType.Pie ? null : diagram;

        /// <summary>
        /// One XYDiagram serves every view; when the first series is a pie, Diagram gives null,
        /// where DevExpress gives a SimpleDiagram.
        /// </summary>
        private readonly XYDiagram diagram = new XYDiagram();

        public void BeginInit()
        {
        }

        public void EndInit()
        {
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var points = Series.Select(s => s.GetPoints(dataSource)).ToList();
            var arguments = points.SelectMany(p => p.Select(v => v.Key)).Distinct().ToList();
            if (arguments.Count == 0)
            {
                return;
            }

            var legendWidth = Legend.Visible ? Math.Min(Width / 3, Series.Max(s => TextRenderer.MeasureText(s.LegendText, Font).Width) + 24) : 0;
            var plot = new Rectangle(40, 10, Math.Max(10, Width - 50 - legendWidth), Math.Max(10, Height - 40));
            // The first series picks the kind: for a pie, only that series is painted and the
            // legend still lists series names, where DevExpress draws every pie series and lists a
            // pie's points in its legend.
            if (Series[0].View == ViewType.Pie)
            {
                PaintPie(e.Graphics, plot, points[0]);
            }
            else
            {
                PaintXY(e.Graphics, plot, arguments, points);
            }

            for (var i = 0; i < Series.Count && Legend.Visible; i++)
            {
                var y = 10 + i * (Font.Height + 4);
                using (var brush = new SolidBrush(Palette[i % Palette.Length]))
                {
                    e.Graphics.FillRectangle(brush, plot.Right + 10, y + 2, 10, 10);
                }

                TextRenderer.DrawText(e.Graphics, Series[i].LegendText, Font, new Point(plot.Right + 24, y), ForeColor);
            }
        }

        private void PaintXY(Graphics graphics, Rectangle plot, List<object> arguments, List<List<KeyValuePair<object, double>>> points)
        {
            var max = Math.Max(points.SelectMany(p => p.Select(v => v.Value)).DefaultIfEmpty(0).Max(), 0);
            var min = Math.Min(points.SelectMany(p => p.Select(v => v.Value)).DefaultIfEmpty(0).Min(), 0);
            var range = max - min == 0 ? 1 : max - min;
            float Y(double value) => (float)(plot.Bottom - (value - min) / range * plot.Height);
            graphics.DrawLine(Pens.Gray, plot.Left, plot.Bottom, plot.Right, plot.Bottom);
            graphics.DrawLine(Pens.Gray, plot.Left, plot.Top, plot.Left, plot.Bottom);
            TextRenderer.DrawText(graphics, max.ToString("G4", CultureInfo.CurrentCulture), Font, new Point(0, plot.Top), ForeColor);
            var slot = (float)plot.Width / arguments.Count;
            for (var a = 0; a < arguments.Count; a++)
            {
                TextRenderer.DrawText(graphics, Convert.ToString(arguments[a], CultureInfo.CurrentCulture), Font, new Rectangle((int)(plot.Left + a * slot), plot.Bottom + 2, (int)slot, Font.Height), ForeColor, TextFormatFlags.HorizontalCenter | TextFormatFlags.EndEllipsis);
            }

            var bars = Series.Where(s => s.View == ViewType.Bar).ToList();
            for (var s = 0; s < Series.Count; s++)
            {
                var values = points[s].ToDictionary(v => v.Key, v => v.Value);
                using (var brush = new SolidBrush(Palette[s % Palette.Length]))
                using (var pen = new Pen(Palette[s % Palette.Length], 2))
                {
                    PointF? previous = null;
                    for (var a = 0; a < arguments.Count; a++)
                    {
                        if (!values.TryGetValue(arguments[a], out var value))
                        {
                            continue;
                        }

                        // Only Bar gets bars; StackedBar, Area, Spline, StepLine, Point and
                        // Doughnut all fall to the line below, where DevExpress draws stacked
                        // bars, filled areas, curves, steps, bare markers or rings.
                        if (Series[s].View == ViewType.Bar)
                        {
                            var width = slot * 0.8f / bars.Count;
                            var x = plot.Left + a * slot + slot * 0.1f + bars.IndexOf(Series[s]) * width;
                            var top = Math.Min(Y(value), Y(0));
                            graphics.FillRectangle(brush, x, top, width, Math.Abs(Y(0) - Y(value)));
                        }
                        else
                        {
                            var point = new PointF(plot.Left + (a + 0.5f) * slot, Y(value));
                            if (previous.HasValue)
                            {
                                graphics.DrawLine(pen, previous.Value, point);
                            }

                            graphics.FillEllipse(brush, point.X - 3, point.Y - 3, 6, 6);
                            previous = point;
                        }
                    }
                }
            }
        }

        private void PaintPie(Graphics graphics, Rectangle plot, List<KeyValuePair<object, double>> values)
        {
            var total = values.Sum(v => Math.Max(0, v.Value));
            if (total <= 0)
            {
                return;
            }

            var size = Math.Min(plot.Width, plot.Height);
            var bounds = new Rectangle(plot.Left, plot.Top, size, size);
            var angle = -90f;
            for (var i = 0; i < values.Count; i++)
            {
                var sweep = (float)(Math.Max(0, values[i].Value) / total * 360);
                using (var brush = new SolidBrush(Palette[i % Palette.Length]))
                {
                    graphics.FillPie(brush, bounds, angle, sweep);
                }

                angle += sweep;
            }
        }
    }

    public enum ViewType
    {
        Bar,
        StackedBar,
        Point,
        Line,
        StepLine,
        Spline,
        Area,
        Pie,
        Doughnut,
    }

    public enum AggregateFunction
    {
        None,
        Average,
    }

    public class Series
    {
        public Series()
        {
        }

        public Series(string name, ViewType view)
        {
            Name = name;
            View = view;
        }

        public string Name { get; set; }

        public ViewType View { get; set; }

        public string ArgumentDataMember { get; set; }

        public List<string> ValueDataMembers { get; } = new List<string>();

        public string LegendTextPattern { get; set; }

        /// <summary>
        /// Stored only: no crosshair is shown here, unlike DevExpress, which shows crosshair labels
        /// over XY series.
        /// </summary>
        public string CrosshairLabelPattern { get; set; }

        /// <summary>
        /// Only {S} is replaced; placeholders that DevExpress fills, such as {A} and {V}, stay as
        /// literal text.
        /// </summary>
        internal string LegendText => string.IsNullOrEmpty(LegendTextPattern) ? Name : LegendTextPattern.Replace("{S}", Name);

        /// <summary>The (argument, value) pairs of the rows whose value is a number.</summary>
        internal List<KeyValuePair<object, double>> GetPoints(object dataSource)
        {
            var result = new List<KeyValuePair<object, double>>();
            var list = ListBindingHelper.GetList(dataSource) as System.Collections.IEnumerable;
            if (list == null || ValueDataMembers.Count == 0)
            {
                return result;
            }

            foreach (var row in list)
            {
                var properties = TypeDescriptor.GetProperties(row);
                var argument = properties.Find(ArgumentDataMember ?? string.Empty, true)?.GetValue(row);
                var value = properties.Find(ValueDataMembers[0], true)?.GetValue(row);
                if (argument != null && argument != DBNull.Value && value != null && value != DBNull.Value)
                {
                    try
                    {
                        result.Add(new KeyValuePair<object, double>(argument, Convert.ToDouble(value, CultureInfo.InvariantCulture)));
                    }
                    catch (FormatException)
                    {
                    }
                }
            }

            return result;
        }
    }

    public class SeriesCollection : System.Collections.ObjectModel.Collection<Series>
    {
        private readonly ChartControl owner;

        internal SeriesCollection(ChartControl owner)
        {
            this.owner = owner;
        }

        /// <summary>
        /// Only an insert repaints; removing or clearing series, or changing a series, does not,
        /// unlike DevExpress.
        /// </summary>
        protected override void InsertItem(int index, Series item)
        {
            base.InsertItem(index, item);
            owner.Invalidate();
        }
    }

    public class Legend
    {
        public string Name { get; set; }

        public bool Visible { get; set; } = true;
    }

    public abstract class Diagram
    {
    }

    public class XYDiagram : Diagram
    {
        public Axis AxisX { get; } = new Axis();
    }

    public class Axis
    {
        public DateTimeScaleOptions DateTimeScaleOptions { get; } = new DateTimeScaleOptions();
    }

    public class DateTimeScaleOptions
    {
        /// <summary>
        /// Stored only: no date-time arguments are aggregated here, unlike DevExpress.
        /// </summary>
        public AggregateFunction AggregateFunction { get; set; } = AggregateFunction.Average;
    }
}
