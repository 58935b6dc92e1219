/*
 * Applies one fixed setup to a DevExpress scheduler and its date navigator, taking colors, fonts
 * and the first visible time from the shared ColorSettings and SchedulerSetting singletons. The
 * constructor only checks its arguments and creates the two time rulers and the tool tip
 * controller. Init must then be called to apply everything. It configures the scheduler inside one
 * BeginInit/EndInit pair, in this order: global options, the time ruler format service, then the
 * day, month and work-week views. Only after the scheduler's EndInit is the navigator set up in
 * its own BeginInit/EndInit pair and bound to that scheduler.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using OblaTec.BW2Browser.Settings;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.Localization;
using DevExpress.XtraScheduler.Services;
using Nortavex.Controls.DateNavigator;

namespace Nortavex.Controls.Calendar.Helpers
{
    /// <summary>
    /// Holds the two controls passed in, plus the rulers, tool tip controller and format service
    /// that it creates and hands to them.
    /// </summary>
    internal class InitializeHelper
    {
        /// <summary>
        /// The time ruler
        /// </summary>
        
        private readonly TimeRuler _dayTimeRuler;
        /// <summary>
        /// The custom time ruler format string service
        /// </summary>
        
        private CustomTimeRulerFormatStringService _customTimeRulerFormatStringService;
        /// <summary>
        /// The date navigator
        /// </summary>
        
        private readonly CustomDateNavigator _dateNavigator;
        /// <summary>
        /// The scheduler control
        /// </summary>
        
        private readonly SchedulerControl _schedulerControl;
        /// <summary>
        /// The time ruler
        /// </summary>
        
        private readonly TimeRuler _weekTimeRuler;
        /// <summary>
        /// The tool tip controller
        /// </summary>
        
        private readonly CustomToolTipController _toolTipController;

        /// <summary>
        /// Initializes a new instance of the <see cref="InitializeHelper" /> class.
        /// </summary>
        /// <param name="schedulerControl">The scheduler control.</param>
        /// <param name="dateNavigator">The date navigator.</param>
        /// <exception cref="ArgumentNullException">
        /// schedulerControl
        /// or
        /// dateNavigator
        /// </exception>
        
        public InitializeHelper(SchedulerControl schedulerControl, CustomDateNavigator dateNavigator)
        {
            // Both arguments are checked before any field is set, so a null argument throws before
            // anything is created.
            if (schedulerControl == null)
            {
                throw new ArgumentNullException("schedulerControl");
            }

            if (dateNavigator == null)
            {
                throw new ArgumentNullException("dateNavigator");
            }

            _schedulerControl = schedulerControl;
            // The day view and the work-week view get separate rulers, so a setting on one ruler,
            // such as the time designator in InitTimeRuler, stays off the other.
            _dayTimeRuler = new TimeRuler();
            _weekTimeRuler = new TimeRuler();
            _dateNavigator = dateNavigator;
            // Created and owned by this helper, and attached to the scheduler in
            // InitSchedulerControl.
            _toolTipController = new CustomToolTipController();
        }

        /// <summary>
        /// Initializes this instance.
        /// </summary>
        
        public void Init()
        {
            // Between BeginInit and EndInit the scheduler is in ISupportInitialize mode, so the
            // many settings below are taken together and finalized at EndInit.
            _schedulerControl.BeginInit();
            InitSchedulerControl();
            InitTimeRuler();
            InitDayView();
            InitMonthView();
            InitWeekView();
            _schedulerControl.EndInit();
            // The navigator is set up only after the scheduler's EndInit, so the scheduler it is
            // bound to in InitDateNavigator is already fully configured.
            _dateNavigator.BeginInit();
            InitDateNavigator();
            _dateNavigator.EndInit();
        }

        /// <summary>
        /// Initializes the date navigator.
        /// </summary>
        
        private void InitDateNavigator()
        {
            // UseBackColor must be true for the BackColor just set to take effect; the view
            // methods follow the same pattern for fonts with UseFont.
            _dateNavigator.AppearanceCalendar.BackColor = ColorSettings.Instance.BackColorDateNavigator;
            _dateNavigator.AppearanceCalendar.Options.UseBackColor = true;
            // The highlighted, selected and pressed day cells share one color pair from
            // ColorSettings, so these three states look alike, while today gets its own colors.
            CalendarAppearances calendarAppearances = _dateNavigator.CalendarAppearance;
            calendarAppearances.DayCellToday.BorderColor = Color.Red;
            calendarAppearances.DayCellToday.BackColor = ColorSettings.Instance.TodayInDateNavigator;
            calendarAppearances.DayCellToday.ForeColor = ColorSettings.Instance.TodayForeColorInDateNavigator;
            calendarAppearances.DayCellHighlighted.BackColor = ColorSettings.Instance.SelectedValue;
            calendarAppearances.DayCellHighlighted.ForeColor = ColorSettings.Instance.SelectedForeColorInDateNavigator;
            calendarAppearances.DayCellSelected.BackColor = ColorSettings.Instance.SelectedValue;
            calendarAppearances.DayCellSelected.ForeColor = ColorSettings.Instance.SelectedForeColorInDateNavigator;
            calendarAppearances.DayCellPressed.BackColor = ColorSettings.Instance.SelectedValue;
            calendarAppearances.DayCellPressed.ForeColor = ColorSettings.Instance.SelectedForeColorInDateNavigator;
            calendarAppearances.DayCellHoliday.BackColor = ColorSettings.Instance.SelectedForeColorInDateNavigator;
            calendarAppearances.DayCellHoliday.Options.UseForeColor = true;
            // With Dock set to Right, the parent's layout places the control, so the fixed
            // Location is overridden and only the width of 179 from Size is kept.
            _dateNavigator.Dock = DockStyle.Right;
            _dateNavigator.HighlightHolidays = false;
            _dateNavigator.HotDate = null;
            _dateNavigator.Location = new Point(0, 0);
            _dateNavigator.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat;
            _dateNavigator.LookAndFeel.UseDefaultLookAndFeel = false;
            _dateNavigator.LookAndFeel.UseWindowsXPTheme = true;
            _dateNavigator.CellPadding = new Padding(2, 1, 2, 1);
            _dateNavigator.HeaderPadding = new Padding(0);
            _dateNavigator.MonthHeaderPadding = new Padding(0);
            // Only one date can be selected at a time.
            _dateNavigator.SelectionMode = CalendarSelectionMode.Single;
            _dateNavigator.ShowTodayButton = false;
            _dateNavigator.Size = new Size(179, 175);
            _dateNavigator.TabIndex = 0;
            // Links the navigator to the scheduler it works with; this is why the scheduler had to
            // finish initializing first.
            _dateNavigator.SchedulerControl = _schedulerControl;
            _dateNavigator.Location = new Point(0, 0);
            _dateNavigator.HighlightHolidays = false;
            _dateNavigator.CalendarVerticalIndent = 0;
            // The flags are combined, so the calendar can switch between month and quarter views.
            _dateNavigator.VistaCalendarViewStyle = VistaCalendarViewStyle.MonthView | VistaCalendarViewStyle.QuarterView;
        }


        /// <summary>
        /// Initializes the scheduler control.
        /// </summary>
        
        private void InitSchedulerControl()
        {
            // This is assigned through the static SchedulerLocalizer.Active, so the custom
            // localizer applies to every scheduler in the process, not only to this one.
            SchedulerLocalizer.Active = new CustomSchedulerLocalizer();
            _schedulerControl.ToolTipController = _toolTipController;
            // Only one appointment can be selected at a time, and no flyout is shown for it.
            _schedulerControl.OptionsCustomization.AllowAppointmentMultiSelect = false;
            _schedulerControl.OptionsCustomization.AllowDisplayAppointmentFlyout = false;
            _schedulerControl.OptionsBehavior.ShowRemindersForm = false;
            _schedulerControl.OptionsBehavior.UseAsyncMode = false;
            SchedulerOptionsCustomization optionsCustomization = _schedulerControl.OptionsCustomization;
            // Users cannot copy appointments, create them or edit them in place. Deleting is
            // allowed only for appointments matching the Recurring or Custom flags, and any other
            // appointment cannot be deleted.
            optionsCustomization.AllowAppointmentCopy = UsedAppointmentType.None;
            optionsCustomization.AllowAppointmentCreate = UsedAppointmentType.None;
            optionsCustomization.AllowAppointmentDelete = UsedAppointmentType.Recurring | UsedAppointmentType.Custom;
            // The dependency form and the appointment form are always allowed, so an appointment
            // can still open its form even though creating and in-place editing are off.
            optionsCustomization.AllowDisplayAppointmentDependencyForm = AllowDisplayAppointmentDependencyForm.Always;
            optionsCustomization.AllowDisplayAppointmentForm = AllowDisplayAppointmentForm.Always;
            optionsCustomization.AllowInplaceEditor = UsedAppointmentType.None;
            // Navigation buttons, animation and tool tips are all turned off.
            _schedulerControl.OptionsView.NavigationButtons.Visibility = NavigationButtonVisibility.Never;
            _schedulerControl.OptionsView.EnableAnimation = false;
            _schedulerControl.OptionsView.ToolTipVisibility = ToolTipVisibility.Never;
        }


        /// <summary>
        /// Initializes the time ruler.
        /// </summary>
        
        private void InitTimeRuler()
        {
            // Reads the format service the scheduler already has, before it is replaced.
            ITimeRulerFormatStringService timeRulerFormatStringService
                = (ITimeRulerFormatStringService) _schedulerControl.GetService(typeof (ITimeRulerFormatStringService));
            // The custom service is given that previous service, so it has to be built before the
            // RemoveService call below.
            _customTimeRulerFormatStringService = new CustomTimeRulerFormatStringService(timeRulerFormatStringService);
            // The old registration is removed first, because a service container generally refuses
            // to add a type that is already registered.
            _schedulerControl.RemoveService(typeof (ITimeRulerFormatStringService));
            _schedulerControl.AddService(typeof (ITimeRulerFormatStringService), _customTimeRulerFormatStringService);
            // Only the day ruler always shows the time designator; the week ruler keeps its
            // default.
            _dayTimeRuler.AlwaysShowTimeDesignator = true;
        }


        /// <summary>
        /// Initializes the day view.
        /// </summary>
        
        private void InitDayView()
        {
            DayView dayView = _schedulerControl.Views.DayView;
            // Adds the ruler created in the constructor to the day view's rulers.
            dayView.TimeRulers.Add(_dayTimeRuler);
            DayViewAppointmentDisplayOptionsEx appointmentDisplayOptions = dayView.AppointmentDisplayOptions;
            // AppointmentHeight is set together with AppointmentAutoHeight, which lets
            // appointments grow to fit their content.
            appointmentDisplayOptions.AppointmentHeight = 100;
            appointmentDisplayOptions.AppointmentAutoHeight = true;
            appointmentDisplayOptions.AllDayAppointmentsStatusDisplayType = AppointmentStatusDisplayType.Time;
            appointmentDisplayOptions.StatusDisplayType = AppointmentStatusDisplayType.Time;
            // Appointments are drawn snapped to whole cells, with their times shown as clock
            // images.
            appointmentDisplayOptions.SnapToCellsMode = AppointmentSnapToCellsMode.Always;
            appointmentDisplayOptions.ShowShadows = true;
            appointmentDisplayOptions.ContinueArrowDisplayType = AppointmentContinueArrowDisplayType.Never;
            appointmentDisplayOptions.TimeDisplayType = AppointmentTimeDisplayType.Clock;
            appointmentDisplayOptions.EndTimeVisibility = AppointmentTimeVisibility.Auto;
            appointmentDisplayOptions.StartTimeVisibility = AppointmentTimeVisibility.Auto;
            // With a 15-minute scale an hour spans four rows, and RowHeight 6 keeps each row low.
            // For example, an appointment from 9:00 to 10:00 covers four rows of height 6, which
            // is 24 in total.
            dayView.TimeScale = TimeSpan.FromMinutes(15);
            dayView.RowHeight = 6;
            DayViewAppearance appearance = dayView.Appearance;
            // The appointment and ruler fonts use the shared family name with separate sizes from
            // SchedulerSetting, and each call builds a new Font object.
            appearance.Appointment.Font = new Font(SchedulerSetting.Instance.FontFamilyName,
                SchedulerSetting.Instance.AppointmentFontSize);
            appearance.Appointment.Options.UseFont = true;
            appearance.TimeRuler.Font = new Font(SchedulerSetting.Instance.FontFamilyName,
                SchedulerSetting.Instance.RulerFontSize);
            appearance.TimeRuler.Options.UseFont = true;
            // The time shown at the top when the view opens comes from SchedulerSetting.
            dayView.TopRowTime = SchedulerSetting.Instance.DefaultTopRowTime;
        }


        /// <summary>
        /// Initializes the week view.
        /// </summary>
        
        private void InitWeekView()
        {
            // Set up like the day view but with fewer display options; TimeScale is not set here,
            // so the work-week view keeps its own scale.
            WorkWeekView workWeekView = _schedulerControl.Views.WorkWeekView;
            // ShowFullWeek makes the work-week view show all seven days instead of only the
            // working days.
            workWeekView.ShowFullWeek = true;
            workWeekView.TimeRulers.Add(_weekTimeRuler);
            DayViewAppointmentDisplayOptionsEx appointmentDisplayOptions = workWeekView.AppointmentDisplayOptions;
            appointmentDisplayOptions.AppointmentAutoHeight = true;
            appointmentDisplayOptions.ContinueArrowDisplayType = AppointmentContinueArrowDisplayType.Never;
            appointmentDisplayOptions.StartTimeVisibility = AppointmentTimeVisibility.Auto;
            appointmentDisplayOptions.EndTimeVisibility = AppointmentTimeVisibility.Auto;
            appointmentDisplayOptions.SnapToCellsMode = AppointmentSnapToCellsMode.Always;
            appointmentDisplayOptions.AllDayAppointmentsStatusDisplayType = AppointmentStatusDisplayType.Time;
            // Uses the same row height, fonts and top time as the day view, so switching between
            // the two views keeps the same layout.
            workWeekView.RowHeight = 6;
            WorkWeekViewAppearance appearance = workWeekView.Appearance;
            appearance.Appointment.Font = new Font(SchedulerSetting.Instance.FontFamilyName,
                SchedulerSetting.Instance.AppointmentFontSize);
            appearance.Appointment.Options.UseFont = true;
            appearance.TimeRuler.Font = new Font(SchedulerSetting.Instance.FontFamilyName,
                SchedulerSetting.Instance.RulerFontSize);
            appearance.TimeRuler.Options.UseFont = true;
            workWeekView.TopRowTime = SchedulerSetting.Instance.DefaultTopRowTime;
        }

        /// <summary>
        /// Initializes the month view.
        /// </summary>
        
        private void InitMonthView()
        {
            // The month view shows recurrence and reminder marks, borders around same-day
            // appointments, and status as time.
            MonthView monthView = _schedulerControl.Views.MonthView;
            MonthViewAppointmentDisplayOptionsEx appointmentDisplayOptions
                = monthView.AppointmentDisplayOptions;
            appointmentDisplayOptions.ShowBordersForSameDayAppointments = true;
            appointmentDisplayOptions.ShowRecurrence = true;
            appointmentDisplayOptions.ShowReminder = true;
            appointmentDisplayOptions.AppointmentAutoHeight = true;
            appointmentDisplayOptions.ContinueArrowDisplayType = AppointmentContinueArrowDisplayType.Never;
            appointmentDisplayOptions.EndTimeVisibility = AppointmentTimeVisibility.Auto;
            appointmentDisplayOptions.StatusDisplayType = AppointmentStatusDisplayType.Time;
            monthView.Appearance.TodayCellHeaderCaptionLine.Options.UseBackColor = true;
            // Saturday and Sunday share one cell. The date-time scrollbar and navigation buttons
            // are hidden, and "more" buttons appear where a cell cannot fit all its appointments.
            monthView.CompressWeekend = true;
            monthView.DateTimeScrollbarVisible = false;
            monthView.NavigationButtonVisibility = NavigationButtonVisibility.Never;
            monthView.ShowMoreButtons = true;
        }
    }
}
