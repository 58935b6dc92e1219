// Stand-in for the DevExpress.XtraScheduler views, options and event arguments (no registry
// serves DevExpress) that the stand-in SchedulerControl reads: the day view's scale, row height,
// first row time and headers; the other views and options are kept for their callers.
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.Utils.Menu;
using DevExpress.XtraScheduler.Drawing;

namespace DevExpress.XtraScheduler
{
    public class SchedulerViewRepository
    {
        internal SchedulerViewRepository(SchedulerControl control)
        {
            DayView = new DayView(control);
        }

        public DayView DayView { get; }

        public SchedulerViewBase WorkWeekView { get; } = new SchedulerViewBase();

        public SchedulerViewBase WeekView { get; } = new SchedulerViewBase();

        public SchedulerViewBase MonthView { get; } = new SchedulerViewBase();

        public SchedulerViewBase TimelineView { get; } = new SchedulerViewBase();

        public SchedulerViewBase GanttView { get; } = new SchedulerViewBase();

        public SchedulerViewBase AgendaView { get; } = new SchedulerViewBase();
    }

    public class SchedulerViewBase
    {
        public bool Enabled { get; set; } = true;

        public NavigationButtonVisibility NavigationButtonVisibility { get; set; }
    }

    public class DayView : SchedulerViewBase
    {
        private readonly SchedulerControl control;
        private TimeSpan timeScale = TimeSpan.FromMinutes(30);
        private TimeSpan topRowTime;
        private int rowHeight;

        internal DayView(SchedulerControl control)
        {
            this.control = control;
        }

        public bool ShowDayHeaders { get; set; } = true;

        public bool AllDayAreaScrollBarVisible { get; set; }

        public TimeOfDayInterval WorkTime { get; set; } = new TimeOfDayInterval(TimeSpan.FromHours(8), TimeSpan.FromHours(17));

        public DayViewAppearance Appearance { get; } = new DayViewAppearance();

        public AppointmentDisplayOptions AppointmentDisplayOptions { get; } = new AppointmentDisplayOptions();

        public List<TimeRuler> TimeRulers { get; } = new List<TimeRuler>();

        public TimeSpan TimeScale
        {
            get => timeScale;
            set
            {
                timeScale = value;
                control.Invalidate();
            }
        }

        public int RowHeight
        {
            get => rowHeight;
            set
            {
                rowHeight = value;
                control.Invalidate();
            }
        }

        /// <summary>The time of the first row shown, rounded down to the time scale.</summary>
        public TimeSpan TopRowTime
        {
            get => topRowTime;
            set
            {
                var ticks = TimeScale.Ticks <= 0 ? value.Ticks : value.Ticks - value.Ticks % TimeScale.Ticks;
                topRowTime = TimeSpan.FromTicks(Math.Max(0, ticks));
                control.Invalidate();
            }
        }
    }

    public class DayViewAppearance
    {
        public AppearanceObject TimeRuler { get; } = new AppearanceObject();
    }

    public class AppointmentDisplayOptions
    {
        public AppointmentTimeVisibility StartTimeVisibility { get; set; }

        public AppointmentTimeVisibility EndTimeVisibility { get; set; }
    }

    public class TimeRuler
    {
        public string Caption { get; set; }
    }

    public class SchedulerOptionsView
    {
        public NavigationButtonOptions NavigationButtons { get; } = new NavigationButtonOptions();

        public bool EnableAnimation { get; set; } = true;

        public ResourceCategoriesOptions ResourceCategories { get; } = new ResourceCategoriesOptions();
    }

    public class NavigationButtonOptions
    {
        public NavigationButtonVisibility Visibility { get; set; }
    }

    public class ResourceCategoriesOptions
    {
        public bool ShowAddButton { get; set; } = true;

        public bool ShowCloseButton { get; set; } = true;
    }

    public class SchedulerOptionsCustomization
    {
        public bool AllowAppointmentMultiSelect { get; set; } = true;

        public UsedAppointmentType AllowAppointmentEdit { get; set; } = UsedAppointmentType.All;

        public UsedAppointmentType AllowAppointmentResize { get; set; } = UsedAppointmentType.All;

        public UsedAppointmentType AllowInplaceEditor { get; set; } = UsedAppointmentType.All;

        public UsedAppointmentType AllowAppointmentCreate { get; set; } = UsedAppointmentType.All;

        public AllowDisplayAppointmentDependencyForm AllowDisplayAppointmentDependencyForm { get; set; }

        public AllowDisplayAppointmentForm AllowDisplayAppointmentForm { get; set; }

        public bool AllowDisplayAppointmentFlyout { get; set; } = true;
    }

    public class SchedulerOptionsRangeControl
    {
        public bool AllowChangeActiveView { get; set; } = true;
    }

    public class SchedulerOptionsBehavior
    {
        public bool ShowRemindersForm { get; set; } = true;
    }

    /// <summary>The bar above the scheduler with its date buttons (a WinForms panel).</summary>
    public class DateNavigationBar
    {
        public bool ShowTodayButton { get; set; } = true;

        public Panel Panel { get; } = new FlowLayoutPanel { Height = 28, Dock = DockStyle.Top };
    }

    public class SchedulerPopupMenu : DXPopupMenu
    {
    }

    public delegate void PopupMenuShowingEventHandler(object sender, PopupMenuShowingEventArgs e);

    public class PopupMenuShowingEventArgs : EventArgs
    {
        public PopupMenuShowingEventArgs(SchedulerPopupMenu menu, SchedulerMenuItemId menuId)
        {
            Menu = menu;
            MenuId = menuId;
        }

        public SchedulerPopupMenu Menu { get; }

        public SchedulerMenuItemId MenuId { get; }
    }

    public delegate void AppointmentViewInfoCustomizingEventHandler(object sender, AppointmentViewInfoCustomizingEventArgs e);

    public class AppointmentViewInfoCustomizingEventArgs : EventArgs
    {
        public AppointmentViewInfoCustomizingEventArgs(AppointmentViewInfo viewInfo)
        {
            ViewInfo = viewInfo;
        }

        public AppointmentViewInfo ViewInfo { get; }
    }

    public enum SchedulerMenuItemId
    {
        DefaultMenu,
        AppointmentMenu,
    }

    public enum SchedulerHitTest
    {
        None,
        Cell,
        AllDayArea,
        AppointmentContent,
        DayHeader,
    }

    public enum SchedulerViewType
    {
        Day,
        Week,
        Month,
        Timeline,
        WorkWeek,
        FullWeek,
        Gantt,
        Agenda,
    }

    public enum SchedulerGroupType
    {
        None,
        Date,
        Resource,
    }

    [Flags]
    public enum UsedAppointmentType
    {
        None = 0,
        Recurring = 1,
        NonRecurring = 2,
        All = 3,
        Custom = 4,
    }

    public enum AllowDisplayAppointmentDependencyForm
    {
        Auto,
        Always,
        Never,
    }

    public enum AllowDisplayAppointmentForm
    {
        Auto,
        Always,
        Never,
    }

    public enum AppointmentTimeVisibility
    {
        Auto,
        Always,
        Never,
    }

    public enum NavigationButtonVisibility
    {
        Auto,
        Always,
        Never,
    }
}
