// Stand-in for the DevExpress.XtraScheduler views (no registry serves DevExpress): each view
// says which interval it shows and lays out its cells and appointments for the stand-in
// SchedulerControl: day (one day), work week (five or seven days from Monday), month (six weeks
// from the Monday before the first), timeline and Gantt (a row a resource, a column a step of
// the finest time scale).
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using DevExpress.Utils;
using DevExpress.XtraScheduler.Drawing;

namespace DevExpress.XtraScheduler
{
    /// <summary>
    /// Builds the layouts of a scheduler's views. The repository keeps one view of each kind for
    /// the control and maps a view type to one of them, falling back to the day view. Each view
    /// lists the intervals it shows, counted from the control's Start. CreateLayout turns those
    /// intervals into headers and cells sized to the given bounds, plus a function that places an
    /// appointment over the cells it overlaps, or gives null where none match. ViewInfo builds a
    /// layout from the control's client area the first time it is read, unless one has been set. In
    /// the month layout the placing function counts appointments per cell, so each call stacks the
    /// next one a line lower and the order of the calls decides the rows.
    /// </summary>
    public class SchedulerViewRepository
    {
        internal SchedulerViewRepository(SchedulerControl control)
        {
            DayView = new DayView(control);
            WorkWeekView = new WorkWeekView(control);
            WeekView = new WeekView(control);
            MonthView = new MonthView(control);
            TimelineView = new TimelineView(control);
            GanttView = new GanttView(control);
            AgendaView = new AgendaView(control);
        }

        public DayView DayView { get; }

        public WorkWeekView WorkWeekView { get; }

        public WeekView WeekView { get; }

        public MonthView MonthView { get; }

        public TimelineView TimelineView { get; }

        public GanttView GanttView { get; }

        public AgendaView AgendaView { get; }

        internal SchedulerViewBase Get(SchedulerViewType type)
        {
            switch (type)
            {
                case SchedulerViewType.WorkWeek:
                    return WorkWeekView;
                case SchedulerViewType.Week:
                // FullWeek gives the same seven-column view as Week in this stub, whereas
                // DevExpress has a separate FullWeekView for it.
                case SchedulerViewType.FullWeek:
                    return WeekView;
                case SchedulerViewType.Month:
                    return MonthView;
                case SchedulerViewType.Timeline:
                    return TimelineView;
                case SchedulerViewType.Gantt:
                    return GanttView;
                case SchedulerViewType.Agenda:
                    return AgendaView;
                default:
                    return DayView;
            }
        }
    }

    /// <summary>The intervals a view shows; Start and End bound them all.</summary>
    public class TimeIntervalCollection : List<TimeInterval>
    {
        public DateTime Start => Count == 0 ? DateTime.MinValue : this.Min(i => i.Start);

        public DateTime End => Count == 0 ? DateTime.MinValue : this.Max(i => i.End);

        /// <summary>The interval from Start to End.</summary>
        public TimeInterval Interval => new TimeInterval(Start, End);
    }

    public abstract class SchedulerViewBase
    {
        private SchedulerViewInfoBase viewInfo;

        internal SchedulerViewBase(SchedulerControl control)
        {
            Control = control;
        }

        public SchedulerControl Control { get; }

        /// <summary>
        /// Only stored in this stub, and nothing here reads it; in DevExpress a disabled view
        /// cannot be made the active one.
        /// </summary>
        public bool Enabled { get; set; } = true;

        public NavigationButtonVisibility NavigationButtonVisibility { get; set; }

        /// <summary>The layout drawn last (made anew when the view has not been drawn yet).</summary>
        public SchedulerViewInfoBase ViewInfo
        {
            get => viewInfo ?? (viewInfo = CreateLayout(Control.ClientRectangle, Control.Font.Height + 6).ViewInfo);
            internal set => viewInfo = value;
        }

        /// <summary>A view with time running left to right.</summary>
        internal virtual bool IsHorizontal => false;

        /// <summary>The length of one cell.</summary>
        internal virtual TimeSpan Step => TimeSpan.FromDays(1);

        /// <summary>The days (or time) shown from the control's start.</summary>
        public TimeIntervalCollection GetVisibleIntervals()
        {
            var result = new TimeIntervalCollection();
            result.AddRange(VisibleDays());
            return result;
        }

        internal virtual DateTime AlignStart(DateTime date)
        {
            return date;
        }

        internal abstract IEnumerable<TimeInterval> VisibleDays();

        internal abstract ViewLayout CreateLayout(Rectangle bounds, int headerHeight);
    }

    /// <summary>What a view draws: headers, cells, and where an appointment goes.</summary>
    internal class ViewLayout
    {
        private readonly Func<Appointment, SchedulerDataStorage, AppointmentViewInfo> place;

        public ViewLayout(SchedulerViewInfoBase viewInfo, Func<Appointment, SchedulerDataStorage, AppointmentViewInfo> place)
        {
            ViewInfo = viewInfo;
            this.place = place;
        }

        public List<SchedulerHeader> Headers { get; } = new List<SchedulerHeader>();

        /// <summary>The captions of the resource rows.</summary>
        public List<SchedulerHeader> ResourceHeaders { get; } = new List<SchedulerHeader>();

        public SchedulerViewInfoBase ViewInfo { get; }

        public int FirstColumnLeft { get; set; }

        public AppointmentViewInfo CreateAppointmentView(Appointment appointment, SchedulerDataStorage storage)
        {
            return place(appointment, storage);
        }
    }

    public class DayView : SchedulerViewBase
    {
        private const int RulerWidth = 48;
        private const int AllDayHeight = 24;

        private TimeSpan timeScale = TimeSpan.FromMinutes(30);
        private TimeSpan topRowTime;
        private int rowHeight;

        internal DayView(SchedulerControl control)
            : base(control)
        {
        }

        public bool ShowDayHeaders { get; set; } = true;

        public bool AllDayAreaScrollBarVisible { get; set; }

        public TimeOfDayInterval WorkTime { get; set; } = new TimeOfDayInterval(TimeSpan.FromHours(8), TimeSpan.FromHours(17));

        public DayViewAppearance Appearance { get; } = new DayViewAppearance();

        public DayViewAppointmentDisplayOptionsEx AppointmentDisplayOptions { get; } = new DayViewAppointmentDisplayOptionsEx();

        public List<TimeRuler> TimeRulers { get; } = new List<TimeRuler>();

        public TimeSpan TimeScale
        {
            get => timeScale;
            set
            {
                timeScale = value <= TimeSpan.Zero ? TimeSpan.FromMinutes(30) : value;
                Control.Invalidate();
            }
        }

        public int RowHeight
        {
            get => rowHeight;
            set
            {
                rowHeight = value;
                Control.Invalidate();
            }
        }

        /// <summary>The time of the first row shown, rounded down to the time scale.</summary>
        public TimeSpan TopRowTime
        {
            get => topRowTime;
            set
            {
                topRowTime = TimeSpan.FromTicks(Math.Max(0, value.Ticks - value.Ticks % TimeScale.Ticks));
                Control.Invalidate();
            }
        }

        internal override TimeSpan Step => TimeScale;

        internal virtual int DayCount => 1;

        internal override IEnumerable<TimeInterval> VisibleDays()
        {
            for (var i = 0; i < DayCount; i++)
            {
                yield return new TimeInterval(Control.Start.AddDays(i), TimeSpan.FromDays(1));
            }
        }

        internal override ViewLayout CreateLayout(Rectangle bounds, int headerHeight)
        {
            var info = new DayViewInfo();
            var days = VisibleDays().ToList();
            var columnWidth = Math.Max(1, (bounds.Width - RulerWidth) / Math.Max(1, days.Count));
            var rowHeightPx = Math.Max(RowHeight, Control.Font.Height + 4);
            var top = bounds.Top + (ShowDayHeaders ? headerHeight : 0);
            var layout = new ViewLayout(info, (a, s) => Place(info, a, top, rowHeightPx)) { FirstColumnLeft = bounds.Left + RulerWidth };
            for (var d = 0; d < days.Count; d++)
            {
                var left = bounds.Left + RulerWidth + d * columnWidth;
                if (ShowDayHeaders)
                {
                    layout.Headers.Add(new SchedulerHeader { Bounds = new Rectangle(left, bounds.Top, columnWidth, headerHeight), Interval = days[d], Caption = days[d].Start.ToString("ddd d") });
                }

                info.CellContainers.Add(new DayViewColumn { Bounds = new Rectangle(left, top, columnWidth, bounds.Bottom - top), Interval = days[d] });
                info.Cells.Add(new TimeCell { Bounds = new Rectangle(left, top, columnWidth, AllDayHeight), Interval = days[d], HitTestType = SchedulerHitTest.AllDayArea });
                var y = top + AllDayHeight;
                for (var time = TopRowTime; time < TimeSpan.FromDays(1) && y < bounds.Bottom; time += TimeScale, y += rowHeightPx)
                {
                    var cellBounds = new Rectangle(left, y, columnWidth, rowHeightPx);
                    info.Cells.Add(new TimeCell { Bounds = cellBounds, Interval = new TimeInterval(days[d].Start + time, TimeScale) });
                    info.Rows.Add(new DayViewRow { Bounds = cellBounds, Interval = new TimeOfDayInterval(time, time + TimeScale) });
                }
            }

            return layout;
        }

        private static AppointmentViewInfo Place(DayViewInfo info, Appointment appointment, int top, int rowHeight)
        {
            if (appointment.AllDay || appointment.Duration >= TimeSpan.FromDays(1))
            {
                var allDay = info.Cells.Where(c => c.HitTestType == SchedulerHitTest.AllDayArea && c.Interval.IntersectsWith(appointment.Interval)).ToList();
                if (allDay.Count == 0)
                {
                    return null;
                }

                return new HorizontalAppointmentViewInfo(appointment) { Bounds = Rectangle.Inflate(Rectangle.FromLTRB(allDay.First().Bounds.Left, allDay.First().Bounds.Top, allDay.Last().Bounds.Right, allDay.First().Bounds.Bottom), -2, -2) };
            }

            var cells = info.Cells.Where(c => c.HitTestType == SchedulerHitTest.Cell && c.Interval.IntersectsWith(appointment.Interval)).ToList();
            if (cells.Count == 0)
            {
                return null;
            }

            var column = cells.Where(c => c.Bounds.X == cells[0].Bounds.X).ToList();
            return new VerticalAppointmentViewInfo(appointment)
            {
                Bounds = Rectangle.FromLTRB(column[0].Bounds.Left + 6, column[0].Bounds.Top, column[0].Bounds.Right - 2, column[column.Count - 1].Bounds.Bottom),
            };
        }
    }

    public class WorkWeekView : DayView
    {
        internal WorkWeekView(SchedulerControl control)
            : base(control)
        {
        }

        public bool ShowFullWeek { get; set; }

        public new WorkWeekViewAppearance Appearance { get; } = new WorkWeekViewAppearance();

        /// <summary>
        /// Always five days, or seven with ShowFullWeek, in this stub; DevExpress takes the days of
        /// a work week from the scheduler's work-day setting.
        /// </summary>
        internal override int DayCount => ShowFullWeek ? 7 : 5;

        internal override DateTime AlignStart(DateTime date)
        {
            // Always goes back to Monday in this stub (a Sunday goes back (0 + 6) % 7 = 6 days),
            // unlike DevExpress, which follows the scheduler's first-day-of-week option.
            return date.AddDays(-(((int)date.DayOfWeek + 6) % 7));
        }
    }

    /// <summary>
    /// Lays the week out as seven time columns, as the work week view does with ShowFullWeek on;
    /// DevExpress's week view shows the days as cells of a single week instead.
    /// </summary>
    public class WeekView : WorkWeekView
    {
        internal WeekView(SchedulerControl control)
            : base(control)
        {
            ShowFullWeek = true;
        }
    }

    public class MonthView : SchedulerViewBase
    {
        internal MonthView(SchedulerControl control)
            : base(control)
        {
        }

        public MonthViewAppointmentDisplayOptionsEx AppointmentDisplayOptions { get; } = new MonthViewAppointmentDisplayOptionsEx();

        public MonthViewAppearance Appearance { get; } = new MonthViewAppearance();

        public bool CompressWeekend { get; set; }

        public bool DateTimeScrollbarVisible { get; set; } = true;

        public bool ShowMoreButtons { get; set; } = true;

        internal override DateTime AlignStart(DateTime date)
        {
            var first = new DateTime(date.Year, date.Month, 1);
            return first.AddDays(-(((int)first.DayOfWeek + 6) % 7));
        }

        internal override IEnumerable<TimeInterval> VisibleDays()
        {
            // Always six weeks (42 days) in this stub, with no week-count setting as in
            // DevExpress's month view.
            for (var i = 0; i < 42; i++)
            {
                yield return new TimeInterval(Control.Start.AddDays(i), TimeSpan.FromDays(1));
            }
        }

        internal override ViewLayout CreateLayout(Rectangle bounds, int headerHeight)
        {
            var info = new SchedulerViewInfoBase();
            var width = Math.Max(1, bounds.Width / 7);
            var height = Math.Max(1, bounds.Height / 6);
            var days = VisibleDays().ToList();
            for (var i = 0; i < days.Count; i++)
            {
                info.Cells.Add(new MonthSingleWeekCell { Bounds = new Rectangle(bounds.Left + i % 7 * width, bounds.Top + i / 7 * height, width, height), Interval = days[i] });
            }

            var perCell = new Dictionary<SchedulerViewCellBase, int>();
            return new ViewLayout(info, (a, s) =>
            {
                var cell = info.Cells.FirstOrDefault(c => c.Interval.Contains(a.Start) || c.Interval.IntersectsWith(a.Interval));
                if (cell == null)
                {
                    return null;
                }

                perCell.TryGetValue(cell, out var index);
                perCell[cell] = index + 1;
                var lineHeight = Control.Font.Height + 4;
                var top = cell.Bounds.Top + lineHeight + index * lineHeight;
                return top + lineHeight > cell.Bounds.Bottom ? null : new HorizontalAppointmentViewInfo(a) { Bounds = new Rectangle(cell.Bounds.Left + 2, top, cell.Bounds.Width - 4, lineHeight - 2) };
            });
        }
    }

    public class TimelineView : SchedulerViewBase
    {
        private const int ResourceWidth = 120;

        internal TimelineView(SchedulerControl control)
            : base(control)
        {
            Scales = new TimeScaleCollection(control);
            Scales.Add(new TimeScaleDay());
        }

        public TimeScaleCollection Scales { get; }

        public int ResourcesPerPage { get; set; }

        public TimelineViewAppointmentDisplayOptionsEx AppointmentDisplayOptions { get; } = new TimelineViewAppointmentDisplayOptionsEx();

        public CellsAutoHeightOptions CellsAutoHeightOptions { get; } = new CellsAutoHeightOptions();

        public TimelineViewAppearance Appearance { get; } = new TimelineViewAppearance();

        public bool ShowMoreButtons { get; set; } = true;

        public int GroupSeparatorWidth { get; set; }

        public bool TimelineScrollBarVisible { get; set; }

        public bool ShowResourceHeaders { get; set; } = true;

        public bool DateTimeScrollbarVisible { get; set; } = true;

        public DeferredScrollingOption DeferredScrolling { get; } = new DeferredScrollingOption();

        internal override bool IsHorizontal => true;

        internal override TimeSpan Step => Finest.Next(Control.Start) - Finest.Floor(Control.Start);

        private TimeScale Finest => Scales.LastOrDefault(s => s.Enabled) ?? new TimeScaleDay();

        /// <summary>The cell (its resource and interval) under a point of the control.</summary>
        /// <summary>The appointment (unless layoutOnly) or cell under a point of the control.</summary>
        public SchedulerHitInfo CalcHitInfo(Point point, bool layoutOnly)
        {
            var appointment = layoutOnly ? null : ViewInfo.AppointmentViewInfos.LastOrDefault(a => a.Bounds.Contains(point));
            if (appointment != null)
            {
                return new SchedulerHitInfo(appointment, SchedulerHitTest.AppointmentContent);
            }

            var cell = ViewInfo.Cells.FirstOrDefault(c => c.Bounds.Contains(point));
            return new SchedulerHitInfo(cell, cell?.HitTestType ?? SchedulerHitTest.None);
        }

        internal override DateTime AlignStart(DateTime date)
        {
            return Finest.Floor(date);
        }

        internal override IEnumerable<TimeInterval> VisibleDays()
        {
            var width = Math.Max(1, Control.ClientSize.Width - (ShowResourceHeaders ? ResourceWidth : 0));
            var count = Math.Max(1, width / 60);
            var time = Control.Start;
            for (var i = 0; i < count; i++)
            {
                var next = Finest.Next(time);
                yield return new TimeInterval(time, next);
                time = next;
            }
        }

        internal override ViewLayout CreateLayout(Rectangle bounds, int headerHeight)
        {
            var info = new SchedulerViewInfoBase();
            var left = bounds.Left + (ShowResourceHeaders ? ResourceWidth : 0);
            var columns = VisibleDays().ToList();
            var width = Math.Max(1, (bounds.Right - left) / Math.Max(1, columns.Count));
            var scales = Scales.Where(s => s.Enabled).ToList();
            var top = bounds.Top + headerHeight * scales.Count;
            var resources = Control.DataStorage?.Resources.Items.Where(r => r.Visible).ToList() ?? new List<Resource>();
            if (resources.Count == 0 || Control.GroupType != SchedulerGroupType.Resource)
            {
                resources = new List<Resource> { null };
            }

            var perPage = ResourcesPerPage > 0 ? Math.Min(ResourcesPerPage, resources.Count) : resources.Count;
            var rowHeight = Math.Max(CellsAutoHeightOptions.MinHeight, Math.Max(1, (bounds.Bottom - top) / Math.Max(1, perPage)));
            var layout = new ViewLayout(info, (a, s) => Place(info, a));
            for (var s = 0; s < scales.Count; s++)
            {
                var x = left;
                foreach (var column in columns)
                {
                    layout.Headers.Add(new SchedulerNoWrappedHeader { Bounds = new Rectangle(x, bounds.Top + s * headerHeight, width, headerHeight), Interval = column, Caption = scales[s].FormatCaption(column.Start) });
                    x += width;
                }
            }

            for (var r = 0; r < perPage; r++)
            {
                var y = top + r * rowHeight;
                if (ShowResourceHeaders && resources[r] != null)
                {
                    layout.ResourceHeaders.Add(new SchedulerHeader { Bounds = new Rectangle(bounds.Left, y, ResourceWidth, rowHeight), Caption = resources[r].Caption, Resource = resources[r] });
                }

                for (var c = 0; c < columns.Count; c++)
                {
                    info.Cells.Add(new TimeCell { Bounds = new Rectangle(left + c * width, y, width, rowHeight), Interval = columns[c], Resource = resources[r], HitTestType = resources[r] == null ? SchedulerHitTest.Cell : SchedulerHitTest.ResourceCell });
                }
            }

            return layout;
        }

        private static AppointmentViewInfo Place(SchedulerViewInfoBase info, Appointment appointment)
        {
            var cells = info.Cells.Where(c => (c.Resource == null || Equals(c.Resource.Id, appointment.ResourceId)) && c.Interval.IntersectsWith(appointment.Interval)).ToList();
            if (cells.Count == 0)
            {
                return null;
            }

            var first = cells[0];
            var last = cells.Last(c => c.Bounds.Y == first.Bounds.Y);
            var x1 = first.Bounds.Left + (int)(first.Bounds.Width * Fraction(first.Interval, appointment.Start));
            var x2 = last.Bounds.Left + (int)(last.Bounds.Width * Fraction(last.Interval, appointment.End));
            return new HorizontalAppointmentViewInfo(appointment) { Bounds = new Rectangle(x1, first.Bounds.Top + 3, Math.Max(6, x2 - x1), Math.Max(6, first.Bounds.Height - 6)), Resource = first.Resource };
        }

        private static double Fraction(TimeInterval interval, DateTime time)
        {
            var total = interval.Duration.TotalMinutes;
            return total <= 0 ? 0 : Math.Max(0, Math.Min(1, (time - interval.Start).TotalMinutes / total));
        }
    }

    /// <summary>
    /// Draws just as the timeline view here; nothing in this stub draws the dependency lines
    /// between appointments that DevExpress's Gantt view shows.
    /// </summary>
    public class GanttView : TimelineView
    {
        internal GanttView(SchedulerControl control)
            : base(control)
        {
        }
    }

    /// <summary>
    /// Behaves as a one-day column view in this stub, whereas DevExpress's agenda view lists
    /// appointments day by day instead of drawing time cells.
    /// </summary>
    public class AgendaView : DayView
    {
        internal AgendaView(SchedulerControl control)
            : base(control)
        {
        }
    }

    /// <summary>The time scales of a timeline, coarsest first; the last enabled one makes the columns.</summary>
    public class TimeScaleCollection : Collection<TimeScale>
    {
        private readonly SchedulerControl control;
        private int updateLevel;

        internal TimeScaleCollection(SchedulerControl control)
        {
            this.control = control;
        }

        public void BeginUpdate()
        {
            updateLevel++;
        }

        public void EndUpdate()
        {
            if (updateLevel > 0 && --updateLevel == 0)
            {
                control.Invalidate();
            }
        }

        protected override void InsertItem(int index, TimeScale item)
        {
            base.InsertItem(index, item);
            if (updateLevel == 0)
            {
                control.Invalidate();
            }
        }
    }

    public abstract class TimeScale
    {
        public bool Enabled { get; set; } = true;

        public bool Visible { get; set; } = true;

        /// <summary>The start of the step that holds the date.</summary>
        public abstract DateTime Floor(DateTime date);

        /// <summary>The start of the next step.</summary>
        public abstract DateTime Next(DateTime date);

        public virtual string FormatCaption(DateTime date)
        {
            return date.ToShortDateString();
        }
    }

    public class TimeScaleDay : TimeScale
    {
        public override DateTime Floor(DateTime date) => date.Date;

        public override DateTime Next(DateTime date) => Floor(date).AddDays(1);

        public override string FormatCaption(DateTime date) => date.ToString("ddd d");
    }

    public class TimeScaleHour : TimeScale
    {
        public override DateTime Floor(DateTime date) => date.Date.AddHours(date.Hour);

        public override DateTime Next(DateTime date) => Floor(date).AddHours(1);

        public override string FormatCaption(DateTime date) => date.ToString("HH:mm");
    }

    public class TimeScale15Minutes : TimeScale
    {
        public override DateTime Floor(DateTime date) => date.Date.AddMinutes(date.TimeOfDay.TotalMinutes - date.TimeOfDay.TotalMinutes % 15);

        public override DateTime Next(DateTime date) => Floor(date).AddMinutes(15);

        public override string FormatCaption(DateTime date) => date.ToString("HH:mm");
    }

    public class TimeScaleWeek : TimeScale
    {
        /// <summary>
        /// Weeks always start on Monday in this stub, whereas DevExpress follows the scheduler's
        /// first-day-of-week option.
        /// </summary>
        public override DateTime Floor(DateTime date) => date.Date.AddDays(-(((int)date.DayOfWeek + 6) % 7));

        public override DateTime Next(DateTime date) => Floor(date).AddDays(7);

        public override string FormatCaption(DateTime date) => Floor(date).ToString("d MMM");
    }

    public class TimeScaleMonth : TimeScale
    {
        public override DateTime Floor(DateTime date) => new DateTime(date.Year, date.Month, 1);

        public override DateTime Next(DateTime date) => Floor(date).AddMonths(1);

        public override string FormatCaption(DateTime date) => date.ToString("MMMM yyyy");
    }

    public class TimeScaleQuarter : TimeScale
    {
        public override DateTime Floor(DateTime date) => new DateTime(date.Year, (date.Month - 1) / 3 * 3 + 1, 1);

        public override DateTime Next(DateTime date) => Floor(date).AddMonths(3);

        public override string FormatCaption(DateTime date) => "Q" + ((date.Month - 1) / 3 + 1) + " " + date.Year;
    }

    public class TimeScaleYear : TimeScale
    {
        public override DateTime Floor(DateTime date) => new DateTime(date.Year, 1, 1);

        public override DateTime Next(DateTime date) => Floor(date).AddYears(1);

        public override string FormatCaption(DateTime date) => date.Year.ToString();
    }

    public class SchedulerHitInfo
    {
        internal SchedulerHitInfo(SchedulerObjectInfo viewInfo, SchedulerHitTest hitTest)
        {
            ViewInfo = viewInfo;
            HitTest = hitTest;
        }

        /// <summary>The cell or appointment hit (null when the point is on neither).</summary>
        public SchedulerObjectInfo ViewInfo { get; }

        public SchedulerHitTest HitTest { get; }
    }

    public class DayViewAppearance
    {
        public AppearanceObject Appointment { get; } = new AppearanceObject();

        public AppearanceObject TimeRuler { get; } = new AppearanceObject();
    }

    public class WorkWeekViewAppearance : DayViewAppearance
    {
    }

    public class MonthViewAppearance
    {
        public AppearanceObject TodayCellHeaderCaptionLine { get; } = new AppearanceObject();
    }

    public class TimelineViewAppearance
    {
        public AppearanceObject Appointment { get; } = new AppearanceObject();

        public AppearanceObject HeaderCaption { get; } = new AppearanceObject();

        public AppearanceObject HeaderCaptionLine { get; } = new AppearanceObject();

        public AppearanceObject AlternateHeaderCaption { get; } = new AppearanceObject();

        public AppearanceObject AlternateHeaderCaptionLine { get; } = new AppearanceObject();

        public AppearanceObject ResourceHeaderCaption { get; } = new AppearanceObject();

        public AppearanceObject ResourceHeaderCaptionLine { get; } = new AppearanceObject();
    }

    public class CellsAutoHeightOptions
    {
        public bool Enabled { get; set; }

        public int MinHeight { get; set; }
    }

    public class DeferredScrollingOption
    {
        public bool Allow { get; set; }
    }

    public class TimeRuler
    {
        public string Caption { get; set; }

        public bool AlwaysShowTimeDesignator { get; set; }
    }
}
