// Stand-in for the DevExpress.XtraScheduler options, appearance, navigators, menus and event
// arguments (no registry serves DevExpress) that the stand-in SchedulerControl uses; options it
// does not act on are kept for their callers.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.Utils.Menu;
using DevExpress.XtraScheduler.Drawing;
using DevExpress.XtraScheduler.Services;

namespace DevExpress.XtraScheduler
{
    public class DayViewAppointmentDisplayOptionsEx
    {
        public int AppointmentHeight { get; set; }

        public bool AppointmentAutoHeight { get; set; }

        public AppointmentStatusDisplayType AllDayAppointmentsStatusDisplayType { get; set; }

        public AppointmentStatusDisplayType StatusDisplayType { get; set; }

        public AppointmentSnapToCellsMode SnapToCellsMode { get; set; }

        public bool ShowShadows { get; set; }

        public AppointmentContinueArrowDisplayType ContinueArrowDisplayType { get; set; }

        public AppointmentTimeDisplayType TimeDisplayType { get; set; }

        public AppointmentTimeVisibility StartTimeVisibility { get; set; }

        public AppointmentTimeVisibility EndTimeVisibility { get; set; }
    }

    public class MonthViewAppointmentDisplayOptionsEx
    {
        public bool ShowBordersForSameDayAppointments { get; set; }

        public bool ShowRecurrence { get; set; }

        public bool ShowReminder { get; set; }

        public bool AppointmentAutoHeight { get; set; }

        public AppointmentContinueArrowDisplayType ContinueArrowDisplayType { get; set; }

        public AppointmentTimeVisibility EndTimeVisibility { get; set; }

        public AppointmentStatusDisplayType StatusDisplayType { get; set; }
    }

    public class TimelineViewAppointmentDisplayOptionsEx
    {
        public bool ShowReminder { get; set; }

        public bool AppointmentAutoHeight { get; set; }

        public AppointmentContinueArrowDisplayType ContinueArrowDisplayType { get; set; }
    }

    public class SchedulerOptionsView
    {
        public NavigationButtonOptions NavigationButtons { get; } = new NavigationButtonOptions();

        public bool EnableAnimation { get; set; } = true;

        public ToolTipVisibility ToolTipVisibility { get; set; }

        public ResourceCategoriesOptions ResourceCategories { get; } = new ResourceCategoriesOptions();

        public ResourceHeaderOptions ResourceHeaders { get; } = new ResourceHeaderOptions();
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

    public class ResourceHeaderOptions
    {
        public int Height { get; set; }

        public bool RotateCaption { get; set; }
    }

    public class SchedulerOptionsCustomization
    {
        public bool AllowAppointmentMultiSelect { get; set; } = true;

        public UsedAppointmentType AllowAppointmentEdit { get; set; } = UsedAppointmentType.All;

        public UsedAppointmentType AllowAppointmentResize { get; set; } = UsedAppointmentType.All;

        public UsedAppointmentType AllowAppointmentDrag { get; set; } = UsedAppointmentType.All;

        public UsedAppointmentType AllowAppointmentDragBetweenResources { get; set; } = UsedAppointmentType.All;

        public UsedAppointmentType AllowAppointmentDelete { get; set; } = UsedAppointmentType.All;

        public UsedAppointmentType AllowAppointmentCopy { get; set; } = UsedAppointmentType.All;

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

        public bool UseAsyncMode { get; set; }
    }

    public class SchedulerOptionsFlyout
    {
        public bool SubjectAutoHeight { get; set; }
    }

    public class SchedulerOptionsDragDrop
    {
        public DragDropMode DragDropMode { get; set; }
    }

    public class SchedulerAppearance
    {
        public AppearanceObject Appointment { get; } = new AppearanceObject();

        public AppearanceObject HeaderCaption { get; } = new AppearanceObject();

        public AppearanceObject AlternateHeaderCaption { get; } = new AppearanceObject();
    }

    public class SchedulerColorSchema
    {
        public Color Cell { get; set; }

        public Color CellBorder { get; set; }

        public Color CellBorderDark { get; set; }

        public Color CellLight { get; set; }

        public Color CellLightBorder { get; set; }

        public Color CellLightBorderDark { get; set; }
    }

    /// <summary>The buttons that page through the resources of a timeline.</summary>
    public class ResourceNavigator
    {
        public ResourceNavigatorVisibility Visibility { get; set; }

        public ResourceNavigatorButtons Buttons { get; } = new ResourceNavigatorButtons();
    }

    public class ResourceNavigatorButtons
    {
        public NavigatorButton First { get; } = new NavigatorButton();

        public NavigatorButton Last { get; } = new NavigatorButton();

        public NavigatorButton Next { get; } = new NavigatorButton();

        public NavigatorButton Prev { get; } = new NavigatorButton();

        public NavigatorButton NextPage { get; } = new NavigatorButton();

        public NavigatorButton PrevPage { get; } = new NavigatorButton();
    }

    public class NavigatorButton
    {
        public bool Visible { get; set; } = true;

        public bool Enabled { get; set; } = true;
    }

    public class DateTimeScrollBar
    {
        public bool Visible { get; set; } = true;
    }

    /// <summary>The date bar above the scheduler with its buttons (a WinForms panel).</summary>
    public class DateNavigationBar
    {
        public bool ShowTodayButton { get; set; } = true;

        public Panel Panel { get; } = new FlowLayoutPanel { Height = 28, Dock = DockStyle.Top };
    }

    /// <summary>
    /// Only the scheduler state service is offered in this stub, while DevExpress's
    /// SchedulerServices also exposes others, such as date-time navigation and selection.
    /// </summary>
    public class SchedulerServices
    {
        internal SchedulerServices(ISchedulerStateService state)
        {
            SchedulerState = state;
        }

        public ISchedulerStateService SchedulerState { get; }
    }

    /// <summary>An entry of the scheduler's menu, known by its id.</summary>
    public class SchedulerMenuItem : DXMenuItem
    {
        public SchedulerMenuItem(string caption, EventHandler click)
            : this(caption, click, null)
        {
        }

        public SchedulerMenuItem(string caption, EventHandler click, Image image)
            : base(caption, click)
        {
            Image = image;
        }

        /// <summary>Raised before the menu is shown, to set Enabled and the like.</summary>
        public event EventHandler Update;

        public SchedulerMenuItemId Id { get; set; } = SchedulerMenuItemId.Custom;

        internal void RaiseUpdate()
        {
            Update?.Invoke(this, EventArgs.Empty);
        }
    }

    public class SchedulerPopupMenu : DXPopupMenu
    {
        internal SchedulerPopupMenu(SchedulerMenuItemId id)
        {
            Id = id;
        }

        public SchedulerMenuItemId Id { get; }

        public SchedulerMenuItem GetMenuItemById(SchedulerMenuItemId id)
        {
            return Items.OfType<SchedulerMenuItem>().FirstOrDefault(i => i.Id == id);
        }

        /// <summary>Removes the entry with that id (nothing when there is none).</summary>
        public void RemoveMenuItem(SchedulerMenuItemId id)
        {
            var item = GetMenuItemById(id);
            if (item != null)
            {
                Items.Remove(item);
            }
        }

        internal void RaiseUpdate()
        {
            foreach (var item in Items.OfType<SchedulerMenuItem>())
            {
                item.RaiseUpdate();
            }
        }
    }

    public delegate void PopupMenuShowingEventHandler(object sender, PopupMenuShowingEventArgs e);

    public class PopupMenuShowingEventArgs : EventArgs
    {
        public PopupMenuShowingEventArgs(SchedulerPopupMenu menu)
        {
            Menu = menu;
        }

        public SchedulerPopupMenu Menu { get; }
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

    public delegate void AppointmentImagesEventHandler(object sender, AppointmentImagesEventArgs e);

    public class AppointmentImagesEventArgs : EventArgs
    {
        public AppointmentImagesEventArgs(AppointmentViewInfo viewInfo)
        {
            ViewInfo = viewInfo;
        }

        public AppointmentViewInfo ViewInfo { get; }

        public List<AppointmentImageInfo> ImageInfoList { get; } = new List<AppointmentImageInfo>();
    }

    public class AppointmentImageInfo
    {
        public Image Image { get; set; }
    }

    public delegate void AppointmentOperationEventHandler(object sender, AppointmentOperationEventArgs e);

    /// <summary>Asks whether an appointment may be dragged, resized or deleted.</summary>
    public class AppointmentOperationEventArgs : EventArgs
    {
        public AppointmentOperationEventArgs(Appointment appointment)
        {
            Appointment = appointment;
        }

        public Appointment Appointment { get; }

        public bool Allow { get; set; } = true;
    }

    public delegate void AppointmentDragEventHandler(object sender, AppointmentDragEventArgs e);

    /// <summary>An appointment being moved: the stored one and its moved copy.</summary>
    public class AppointmentDragEventArgs : EventArgs
    {
        public AppointmentDragEventArgs(Appointment sourceAppointment, Appointment editedAppointment, Resource hitResource)
        {
            SourceAppointment = sourceAppointment;
            EditedAppointment = editedAppointment;
            HitResource = hitResource;
        }

        public Appointment SourceAppointment { get; }

        public Appointment EditedAppointment { get; }

        public Resource HitResource { get; }

        public bool Allow { get; set; } = true;
    }

    public delegate void AppointmentResizeEventHandler(object sender, AppointmentResizeEventArgs e);

    /// <summary>An appointment being resized at one side: the stored one and its resized copy.</summary>
    public class AppointmentResizeEventArgs : EventArgs
    {
        public AppointmentResizeEventArgs(Appointment sourceAppointment, Appointment editedAppointment, ResizedSide resizedSide)
        {
            SourceAppointment = sourceAppointment;
            EditedAppointment = editedAppointment;
            ResizedSide = resizedSide;
        }

        public Appointment SourceAppointment { get; }

        public Appointment EditedAppointment { get; }

        public ResizedSide ResizedSide { get; }

        public bool Allow { get; set; } = true;

        public bool Handled { get; set; }
    }

    public delegate void MoreButtonClickedEventHandler(object sender, MoreButtonClickedEventArgs e);

    public class MoreButtonClickedEventArgs : EventArgs
    {
        public bool Handled { get; set; }
    }

    public delegate void AppointmentFlyoutShowingEventHandler(object sender, AppointmentFlyoutShowingEventArgs e);

    public class AppointmentFlyoutShowingEventArgs : EventArgs
    {
        public AppointmentFlyoutShowingEventArgs(Appointment appointment)
        {
            FlyoutData = new AppointmentFlyoutData(appointment);
        }

        public AppointmentFlyoutData FlyoutData { get; }

        public bool Cancel { get; set; }
    }

    public class AppointmentFlyoutData
    {
        internal AppointmentFlyoutData(Appointment appointment)
        {
            Appointment = appointment;
            Subject = appointment?.Subject;
        }

        public Appointment Appointment { get; }

        public string Subject { get; set; }

        public bool ShowReminder { get; set; } = true;
    }

    public enum SchedulerMenuItemId
    {
        Custom,
        DefaultMenu,
        AppointmentMenu,
        RulerMenu,
        InsertAppointment,
        OpenAppointment,
        Copy,
        Cut,
        Paste,
        GoTomorrow,
        GoToDay,
        GoToToday,
        Delete,
        GotoDate,
        SwitchTimeScales,
    }

    public enum SchedulerHitTest
    {
        None,
        Cell,
        AllDayArea,
        AppointmentContent,
        DayHeader,
        ResourceCell,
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

    public enum AppointmentStatusDisplayType
    {
        Never,
        Time,
        Bounds,
    }

    public enum AppointmentSnapToCellsMode
    {
        Auto,
        Always,
        Never,
        Disabled,
    }

    public enum AppointmentContinueArrowDisplayType
    {
        Auto,
        Never,
        ArrowWithText,
        Arrow,
    }

    public enum AppointmentTimeDisplayType
    {
        Auto,
        Clock,
        Text,
    }

    public enum ToolTipVisibility
    {
        Standard,
        Always,
        Never,
    }

    public enum ResizedSide
    {
        AtStartTime,
        AtEndTime,
    }

    public enum DragDropMode
    {
        Standard,
        Manual,
    }

    public enum ResourceNavigatorVisibility
    {
        Auto,
        Always,
        Never,
    }
}
