// Stand-in for DevExpress.XtraScheduler.DateNavigator (no registry serves DevExpress): a WinForms
// MonthCalendar bound to a scheduler. Choosing days hands them to its controller, which shows
// them in the scheduler (start and view: one day, a work week or week, or the month); the days
// the scheduler shows are drawn bold, and the calendar moves to them when its months don't show them.
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.XtraScheduler.Native;

namespace DevExpress.XtraScheduler
{
    public class DateNavigator : MonthCalendar, ISupportInitialize, IDateNavigatorControllerOwner
    {
        private SchedulerControl schedulerControl;
        private DateNavigatorControllerBase controller;
        private bool initializing;

        public DateNavigator()
        {
            MaxSelectionCount = 42;
        }

        public SchedulerControl SchedulerControl
        {
            get => schedulerControl;
            set
            {
                if (schedulerControl != null)
                {
                    schedulerControl.VisibleIntervalChanged -= OnVisibleIntervalChanged;
                }

                schedulerControl = value;
                if (schedulerControl != null)
                {
                    schedulerControl.VisibleIntervalChanged += OnVisibleIntervalChanged;
                    ShowVisibleDays();
                }
            }
        }

        /// <summary>The chosen date.</summary>
        public DateTime DateTime
        {
            get => SelectionStart.Date;
            set => SetDate(value);
        }

        /// <summary>
        /// The appearance, look-and-feel and padding settings are only stored in this stub; the
        /// MonthCalendar draws its days without them, whereas DevExpress paints the navigator's
        /// cells, headers and skin from such settings.
        /// </summary>
        public AppearanceObject AppearanceCalendar { get; } = new AppearanceObject();

        public CalendarAppearances CalendarAppearance { get; } = new CalendarAppearances();

        /// <summary>
        /// Only stored in this stub: no day is coloured differently because of it, whereas the
        /// DevExpress navigator highlights holidays when it is set.
        /// </summary>
        public bool HighlightHolidays { get; set; }

        public DateTime? HotDate { get; set; }

        public UserLookAndFeel LookAndFeel { get; } = new UserLookAndFeel();

        public Padding CellPadding { get; set; }

        public Padding HeaderPadding { get; set; }

        public Padding MonthHeaderPadding { get; set; }

        public CalendarSelectionMode SelectionMode
        {
            get => MaxSelectionCount == 1 ? CalendarSelectionMode.Single : CalendarSelectionMode.Multiple;
            set => MaxSelectionCount = value == CalendarSelectionMode.Single ? 1 : 42;
        }

        public bool ShowTodayButton
        {
            get => ShowToday;
            set => ShowToday = value;
        }

        public int CalendarVerticalIndent { get; set; }

        public VistaCalendarViewStyle VistaCalendarViewStyle { get; set; }

        /// <summary>The controller that turns chosen days into the scheduler's view.</summary>
        protected DateNavigatorControllerBase Controller => controller ?? (controller = CreateController());

        SchedulerControl IDateNavigatorControllerOwner.SchedulerControl => schedulerControl;

        TimeInterval IDateNavigatorControllerOwner.SelectedDays => new TimeInterval(SelectionStart.Date, SelectionEnd.Date.AddDays(1));

        TimeInterval IDateNavigatorControllerOwner.ShownDays
        {
            get
            {
                var range = GetDisplayRange(false);
                return new TimeInterval(range.Start.Date, range.End.Date.AddDays(1));
            }
        }

        public void BeginInit()
        {
            initializing = true;
        }

        public void EndInit()
        {
            initializing = false;
        }

        protected virtual DateNavigatorControllerBase CreateController()
        {
            return new DateNavigatorControllerWin(this);
        }

        protected override void OnDateSelected(DateRangeEventArgs drevent)
        {
            base.OnDateSelected(drevent);
            if (!initializing)
            {
                Controller.ApplySelection();
            }
        }

        private void OnVisibleIntervalChanged(object sender, EventArgs e)
        {
            ShowVisibleDays();
        }

        private void ShowVisibleDays()
        {
            var visible = schedulerControl.ActiveView.GetVisibleIntervals();
            BoldedDates = visible.Select(i => i.Start.Date).Distinct().ToArray();

            // Days the calendar's months don't show: it moves to the middle of them.
            var shown = GetDisplayRange(false);
            if (visible.Count > 0 && (visible.Start < shown.Start.Date || visible.End > shown.End.Date.AddDays(1)))
            {
                SetDate(visible.Start.AddTicks((visible.End - visible.Start).Ticks / 2).Date);
            }
        }
    }

    public class CalendarAppearances
    {
        public AppearanceObject DayCellToday { get; } = new AppearanceObject();

        public AppearanceObject DayCellHighlighted { get; } = new AppearanceObject();

        public AppearanceObject DayCellSelected { get; } = new AppearanceObject();

        public AppearanceObject DayCellPressed { get; } = new AppearanceObject();

        public AppearanceObject DayCellHoliday { get; } = new AppearanceObject();
    }

    public enum CalendarSelectionMode
    {
        Single,
        Multiple,
    }

    [Flags]
    public enum VistaCalendarViewStyle
    {
        Default = 0,
        MonthView = 1,
        YearView = 2,
        QuarterView = 4,
        YearsGroupView = 8,
        CenturyView = 16,
    }
}
