/*
 * Shows today's time records in a read-only DevExpress scheduler day view and colours its cells
 * from work and holiday periods. Init stores the view info and hooks Load, and the Load handler
 * configures the control. LoadData fetches the periods and items through the business item, then
 * runs CreateAppointments on the UI thread to refill the data storage. The drawing handlers read
 * the shared TimePeriods dictionary and each appointment's source item: cells get background
 * colours, and appointments get a status style and a body made of a time line plus a text line.
 * Double-click and the toolbar button pass control to callbacks on the view info.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using DevExpress.Utils;
using DevExpress.Utils.Menu;
using DevExpress.XtraScheduler;
using DevExpress.XtraScheduler.Drawing;
using Microsoft.VisualBasic;
using Nortavex.Controls.Explorer.DesktopItemView.Extentions;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    /// <summary>
    /// Day-view control for time records; Init must be called before the control loads, because the
    /// Load handler and LoadData read the stored info.
    /// </summary>
    internal class MyTimeRecordsDesktopItem : DesktopBaseItem<MyTimeRecordsViewInfo>, IMyTimeRecordsDesktopItem
    {
        private const int IMAGE_HEIGHT = 12;
        private const string TIME_FORMAT = "H:mm";
        private const int BORDER_WIDTH = 5;
        private IContainer components;
        private SchedulerControl scheduler;
        private SchedulerDataStorage schedulerDataStorage1;
        private BindingSource myTimeRecordsItemInfoBindingSource;
        private readonly Color SelectedColor = Color.FromArgb(255, 220, 235, 255);
        private readonly Color UndefinedColor = Color.FromArgb(230, 230, 230);
        private readonly Color InTimeColor = Color.PaleGreen;
        private readonly Color WorkTimeColor = Color.FromArgb(255, 250, 204);
        private readonly Color HolidayColor = Color.NavajoWhite;
        /// <summary>
        /// Periods grouped by reason; empty until LoadData replaces the whole dictionary, so
        /// drawing before that leaves cells in the undefined colour.
        /// </summary>
        private Dictionary<TimeReasonType, ICollection<TimePeriodInfo>> TimePeriods { get; set; } = new Dictionary<TimeReasonType, ICollection<TimePeriodInfo>>();
        /// <summary>
        /// Sorted set searched by the day header handler for a caption that matches the header
        /// interval.
        /// </summary>
        private readonly SortedSet<CallAppearanceInfo> _callAppearanceInfos = new SortedSet<CallAppearanceInfo>();
        public MyTimeRecordsDesktopItem(OblaTec.BW2Browser.Skin.ISkin skin)
            : base(skin)
        {
            InitializeComponent();
        }

        /// <summary>
        /// Only stores the info and subscribes to Load; the scheduler is configured later, in
        /// InitControl.
        /// </summary>
        public void Init(MyTimeRecordsViewInfo info)
        {
            this.info = info;
            Load += OnLoad;

        }

        /// <summary>
        /// Configures the scheduler as a read-only single-day view; runs from the Load handler.
        /// </summary>
        private void InitControl()
        {
            scheduler.Start = DateTime.Today;
            scheduler.DoubleClick += (s, e) => OpenItemInfo();
            scheduler.AppointmentViewInfoCustomizing += Scheduler_AppointmentViewInfoCustomizing;
            scheduler.CustomDrawAppointment += Scheduler_CustomDrawAppointment;
            scheduler.CustomDrawTimeCell += OnSchedulerControlCustomDrawTimeCell;
            scheduler.CustomDrawDayHeader += OnSchedulerControlCustomDrawDayHeader;
            scheduler.OptionsView.NavigationButtons.Visibility = NavigationButtonVisibility.Never;
            scheduler.OptionsView.EnableAnimation = false;
            scheduler.DayView.ShowDayHeaders = false;
            scheduler.OptionsCustomization.AllowAppointmentMultiSelect = false;
            scheduler.OptionsRangeControl.AllowChangeActiveView = false;
            scheduler.OptionsBehavior.ShowRemindersForm = false;
            scheduler.OptionsCustomization.AllowAppointmentEdit = UsedAppointmentType.None;
            scheduler.OptionsCustomization.AllowAppointmentResize = UsedAppointmentType.None;
            scheduler.OptionsCustomization.AllowInplaceEditor = UsedAppointmentType.None;
            scheduler.OptionsCustomization.AllowAppointmentMultiSelect = false;
            scheduler.OptionsCustomization.AllowAppointmentCreate = UsedAppointmentType.None;
            scheduler.OptionsCustomization.AllowDisplayAppointmentDependencyForm = AllowDisplayAppointmentDependencyForm.Always;
            scheduler.OptionsCustomization.AllowDisplayAppointmentForm = AllowDisplayAppointmentForm.Always;
            scheduler.DateNavigationBar.ShowTodayButton = false;
            // Each time slot is 20 minutes and each row is 8 pixels high, so one hour takes three
            // rows.
            scheduler.Views.DayView.TimeScale = TimeSpan.Parse("00:20:00");
            scheduler.Views.DayView.RowHeight = 8;
            scheduler.OptionsCustomization.AllowDisplayAppointmentFlyout = false;

            // RemoveAt(0) always removes the current first child, so these three calls remove the
            // first three controls of the navigation bar panel; the panel must hold at least three
            // controls.
            scheduler.DateNavigationBar.Panel.Controls.RemoveAt(0);
            scheduler.DateNavigationBar.Panel.Controls.RemoveAt(0);
            scheduler.DateNavigationBar.Panel.Controls.RemoveAt(0);
            // Every item is removed from each context menu before it appears, so right-click
            // offers nothing.
            scheduler.PopupMenuShowing += (sched, evargs) =>
            {
                evargs.Menu.Items.Clear();
            };

            scheduler.Start = DateTime.Today;

            // Default working hours of 8:00–17:00 are used when no Work period is available, for
            // example when LoadData has not yet filled TimePeriods.
            TimeOfDayInterval workTime = new TimeOfDayInterval(
                new TimeSpan(8, 0, 0), 
                new TimeSpan(17, 0, 0));
            if (TimePeriods.Count != 0 && TimePeriods.ContainsKey(TimeReasonType.Work))
            {
                // Takes the first Work period in the collection's enumeration order; if the
                // collection is empty, the default stays.
                var firstPeriod = TimePeriods[TimeReasonType.Work]
                    .ToList().FirstOrDefault();
                if (firstPeriod != null)
                {
                    // Only the time of day of Start and End is used; the date part is ignored.
                    workTime = new TimeOfDayInterval(new TimeSpan(firstPeriod.Start.TimeOfDay.Ticks), 
                        new TimeSpan(firstPeriod.End.TimeOfDay.Ticks));
                }


            }
            scheduler.Views.DayView.WorkTime = workTime;
            // Scrolls so the row ten minutes before now is at the top; at 0:05 this gives 23:55 of
            // the previous day, so the view scrolls to the end of the day.
            scheduler.Views.DayView.TopRowTime =DateAndTime.Now.AddMinutes(-10).TimeOfDay;
        }

        /// <summary>
        /// Replaces a day header caption with the text of the first Default-indication entry whose
        /// interval equals the header interval, followed by the short date.
        /// </summary>
        private void OnSchedulerControlCustomDrawDayHeader(object sender, CustomDrawObjectEventArgs e)
        {
            if (e.ObjectInfo is SchedulerHeader header)
            {
                var info = _callAppearanceInfos.Where(x => x.Indication == OblaTec.BW2Browser.Skin.CalendarIndication.Default)
                        .FirstOrDefault(x => x.TimeInterval.Equals(header.Interval));
                if (info != null)
                    header.Caption = $"{info.Text} ({header.Interval.Start.Date.ToShortDateString()})";
            }
        }

        /// <summary>
        /// Colours time cells. Every cell starts grey, and the cell containing the current moment
        /// gets a green second colour. All-day cells are then tinted from the periods, and work
        /// takes priority over holiday.
        /// </summary>
        private void OnSchedulerControlCustomDrawTimeCell(object sender, CustomDrawObjectEventArgs e)
        {
            // Direct cast, so any object other than a SchedulerViewCellBase throws here.
            var cell = (SchedulerViewCellBase)e.ObjectInfo;
            cell.SelectionAppearance.BackColor = SelectedColor;
            cell.SelectionAppearance.BackColor2 = SelectedColor;
            cell.Appearance.BackColor = UndefinedColor;
            cell.Appearance.BorderColor = Color.FromArgb(150, 150, 150);

            DateTime now = DateTime.Now;
            if (cell.Interval.Start <= now && now <= cell.Interval.End)
            {
                cell.Appearance.BackColor2 = InTimeColor;
            }

            // Only all-day area cells are tinted from the periods; ordinary time slots keep the
            // colours set above.
            if (cell.HitTestType != SchedulerHitTest.AllDayArea)
                return;

            if (TimePeriods.Count == 0)
            {
                return; 
                
            }
            
            // Strict overlap test: a period that only touches the cell boundary does not count.
            // For example, a work period ending at 17:00 does not tint a cell starting at 17:00.
            if (TimePeriods.TryGetValue(TimeReasonType.Work, out var workIntervals) &&
                workIntervals.Any(i => i.Start < cell.Interval.End && i.End > cell.Interval.Start))
            {
                cell.Appearance.BackColor = WorkTimeColor;
                return;
            }           
            
            if (TimePeriods.TryGetValue(TimeReasonType.Holiday, out var holidayIntervals) &&
                holidayIntervals.Any(i => i.Start < cell.Interval.End && i.End > cell.Interval.Start))
            {
                cell.Appearance.BackColor = HolidayColor;
            }
        }

        /// <summary>
        /// Checks whether the scheduler has already disposed this appointment; disposed
        /// appointments are skipped by both drawing handlers.
        /// </summary>
        private static bool IsDisposed(Appointment appointment)
        {
            return ((IPersistentObject)appointment).IsDisposed;
        }

        /// <summary>
        /// Draws vertical (day view) appointments with a custom body. Setting Handled after
        /// DrawDefault stops the scheduler from drawing the appointment a second time.
        /// </summary>
        private void Scheduler_CustomDrawAppointment(object sender, CustomDrawObjectEventArgs e)
        {
            if (e.ObjectInfo is IAppointmentView view && IsDisposed(view.Appointment))
            {
                return;
            }
            var vi = e.ObjectInfo as VerticalAppointmentViewInfo;
            if (vi == null)
            {
                return;
            }

            var sourceItem = vi.Appointment.GetSourceItem();
            DrawAppointmentWithoutProcessing(e, sourceItem, vi);

            e.DrawDefault();
            e.Handled = true;
        }

        /// <summary>
        /// Replaces the view info's inner items with a time line and, if there is room, a text
        /// line.
        /// </summary>
        private void DrawAppointmentWithoutProcessing(CustomDrawObjectEventArgs e, MyTimeRecordsItemInfo sourceItem, VerticalAppointmentViewInfo vi)
        {
            var newInnerControls = new ViewInfoItemCollection();
            CreateDefaultBody(vi, sourceItem, newInnerControls, vi.InnerBounds.Top, IMAGE_HEIGHT, vi.InnerBounds.Height);

            vi.Items.Clear();
            vi.Items.AddRange(newInnerControls);
        }

        /// <summary>
        /// Sets appointment colours from the source item's status style; the border fill goes to
        /// the status strip.
        /// </summary>
        private void Scheduler_AppointmentViewInfoCustomizing(object sender, AppointmentViewInfoCustomizingEventArgs e)
        {
            Appointment appointment = e.ViewInfo.Appointment;
            if (IsDisposed(appointment))
                return;

            MyTimeRecordsItemInfo rowItem = appointment.GetSourceItem();
            StyleInfo style = GetStyleByItemStatus(rowItem.Status);
            e.ViewInfo.Appearance.BackColor = style.BackGroundColor;
            e.ViewInfo.Appearance.BorderColor = style.BorderColor;
            e.ViewInfo.Status.Color = style.BorderFillColor;
            e.ViewInfo.Appearance.ForeColor = style.TextColor;
        }

        /// <summary>
        /// Double-click handler. Multi-select is disabled, so at most one appointment is selected;
        /// with none selected, or with no source item attached, nothing happens.
        /// </summary>
        private async void OpenItemInfo()
        {
            Appointment item = scheduler.SelectedAppointments.FirstOrDefault();
            if (item == null)
                return;

            MyTimeRecordsItemInfo rowItem = item.GetSourceItem();

            if (rowItem == null)
                return;

            await info.BusinessItem.ExecuteAsInteractiveAsync<IInteractive>(async i => await info.OpenItemAction.Invoke(i, rowItem));
        }


        private void OnLoad(object sender, EventArgs e)
        {
            InitControl();
        }

        /// <summary>
        /// Runs inside the business item's interactive context. The periods are read synchronously
        /// through Result, then today's items are awaited.
        /// </summary>
        protected override async Task LoadData()
        {
            await info.BusinessItem.ExecuteAsInteractiveAsync<IInteractive>(async i =>
            {
                // The as cast gives null if the returned object is not this exact dictionary type.
                TimePeriods = info.GetTimePeriodsFunc.Invoke().Result as Dictionary<TimeReasonType, ICollection<TimePeriodInfo>>;
                ICollection<MyTimeRecordsItemInfo> model = await info.GetItemsFunc.Invoke(i, FiltersKind.DateRangeFilter.Today);
                // CreateAppointments touches the controls, so it is run through SafeInvoke.
                this.SafeInvoke(c => CreateAppointments(model), true);
            });
        }


        /// <summary>
        /// Rebuilds the storage with one appointment per record, each carrying its record as the
        /// source item for the drawing and click handlers.
        /// </summary>
        private void CreateAppointments(ICollection<MyTimeRecordsItemInfo> myTimeRecords)
        {
            List<Appointment> sourceAppointments = new List<Appointment>();
            foreach (MyTimeRecordsItemInfo taskItem in myTimeRecords)
            {
                Appointment appt = scheduler.DataStorage.CreateAppointment(AppointmentType.Normal, taskItem.DateStart, taskItem.DateEnd, taskItem.Subject);
                appt.SetSourceItem(taskItem);
                sourceAppointments.Add(appt);
            }

            // The storage's Appointments are bound to this binding source through the mappings set
            // in InitializeComponent.
            myTimeRecordsItemInfoBindingSource.DataSource = myTimeRecords;

            var appointments = new List<Appointment>(myTimeRecords.Count);
            foreach (MyTimeRecordsItemInfo taskItem in myTimeRecords)
            {
                Appointment appointment = schedulerDataStorage1.CreateAppointment(AppointmentType.Normal);

                schedulerDataStorage1.SetAppointmentId(appointment, taskItem.ItemId);

                var dateStart = taskItem.DateStart;
                var dateEnd = taskItem.DateEnd;

                appointment.Start = dateStart;
                // A midnight end is moved one day later. For example, an end of 0:00 becomes 0:00
                // of the following day.
                appointment.End = FixMultiDayAppointmentEndDate(dateEnd);


                // A record whose start and end are the same moment at 0:00 becomes an all-day
                // appointment; because of the end fix above, it then spans exactly one day.
                if (taskItem.DateStart == taskItem.DateEnd)
                    if (taskItem.DateEnd.Hour == 0)
                        if (taskItem.DateEnd.Minute == 0)
                            appointment.AllDay = true;

                appointment.StatusKey = 2;
                appointment.Subject = taskItem.Subject;
                appointment.Description = taskItem.Text;

                appointment.SetSourceItem(taskItem);

                appointments.Add(appointment);
            }

            // Clearing first makes each load replace the previous appointments rather than add to
            // them.
            schedulerDataStorage1.Appointments.Clear();
            schedulerDataStorage1.Appointments.AddRange(appointments.ToArray());

        }


        /// <summary>
        /// Offers a single toolbar button that runs the create-call callback in the business item's
        /// interactive context.
        /// </summary>
        public IEnumerable<DesktopItemActionInfo> GetDesktopItemActions()
        {
            yield return new DesktopItemActionButtonInfo
            {
                Image = info.CreateCallCaption.Image,
                Text = info.CreateCallCaption.Text,
                Action = async (s, e) => await info.BusinessItem.ExecuteAsInteractiveAsync<IInteractive>(async i => await info.CreateCallAction.Invoke(i))
            };
        }

        /// <summary>
        /// The time line takes the top IMAGE_HEIGHT pixels, and the text line goes below it if the
        /// body is tall enough.
        /// </summary>
        private void CreateDefaultBody(VerticalAppointmentViewInfo vi, MyTimeRecordsItemInfo sourceItem, ViewInfoItemCollection collection, int top, int imageHeight, int height)
        {
            AddTimeTextItem(vi, sourceItem, top, imageHeight, 0, collection);
            TryAddSubjectTextItem(vi, sourceItem, top, height, collection);
        }

        /// <summary>
        /// UseForeColor makes the black text colour override the appointment style's text colour on
        /// these items.
        /// </summary>
        private void InitText(ViewInfoHorizontalTextItem item)
        {
            item.Appearance.ForeColor = Color.Black;
            item.Appearance.Font = new Font("Tahoma", 8.5f);
            item.Appearance.Options.UseForeColor = true;
            item.Appearance.Options.UseTextOptions = true;
        }

        /// <summary>
        /// Any status other than Done or Paused uses the Scheduled style.
        /// </summary>
        private StyleInfo GetStyleByItemStatus(TimeRecordStatus timeRecordsEnum)
        {
            switch (timeRecordsEnum)
            {
                case TimeRecordStatus.Done:
                    return info.DoneStyle;
                case TimeRecordStatus.Scheduled:
                    return info.ScheduledStyle;
                case TimeRecordStatus.Paused:
                    return info.PausedStyle;
                default:
                    return info.ScheduledStyle;
            }

        }

        /// <summary>
        /// Shows the record's Text, which is its Description, on one trimmed line below the time
        /// line.
        /// </summary>
        private void TryAddSubjectTextItem(AppointmentViewInfo vi, MyTimeRecordsItemInfo sourceItem, int top, int height, ViewInfoItemCollection collection)
        {
            // Height left after the time line and a 5-pixel gap. For example, a height of 40 gives
            // 40 − 12 − 5 = 23.
            var textHeight = height - IMAGE_HEIGHT - BORDER_WIDTH;


            // The text is added only if the appointment is taller than 29 pixels, so that more
            // than 12 pixels remain.
            if (textHeight <= IMAGE_HEIGHT)
                return;

            var textTop = top + IMAGE_HEIGHT + BORDER_WIDTH;

            var textItem = new ViewInfoHorizontalTextItem
            {
                Text = sourceItem.Text,
                Bounds = new Rectangle(vi.InnerBounds.Left, textTop, vi.InnerBounds.Width, textHeight)
            };


            InitText(textItem);
            textItem.Appearance.TextOptions.Trimming = Trimming.EllipsisCharacter;
            textItem.Appearance.TextOptions.VAlignment = VertAlignment.Top;
            textItem.Appearance.TextOptions.HAlignment = HorzAlignment.Near;
            textItem.Appearance.TextOptions.WordWrap = WordWrap.NoWrap;

            collection.Add(textItem);
        }

        /// <summary>
        /// Builds the "H:mm-H:mm" line, for example "9:05-10:30", from the appointment's own start
        /// and end. The line is shifted right 17 pixels per image; it is called with zero images,
        /// so it uses the full width.
        /// </summary>
        private void AddTimeTextItem(AppointmentViewInfo vi, MyTimeRecordsItemInfo sourceItem, int top, int imageHeight, int imageCount, ViewInfoItemCollection collection)
        {
            int startOffset = 0;
            int endOffset = 0;
            DateTime originalDateStart = vi.Appointment.Start.AddMinutes(startOffset);
            DateTime originalDateEnd = vi.Appointment.End.AddMinutes(-endOffset);
            string dateText = $"{originalDateStart.ToString(TIME_FORMAT)}-{originalDateEnd.ToString(TIME_FORMAT)}";
            int left = imageCount * 17;
            var item = new ViewInfoHorizontalTextItem
            {
                Text = dateText,
                Bounds = new Rectangle(vi.InnerBounds.Left + left, top, vi.InnerBounds.Width - left, imageHeight)
            };


            InitText(item);
            item.Appearance.TextOptions.Trimming = Trimming.EllipsisCharacter;

            collection.Add(item);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            DevExpress.XtraScheduler.TimeRuler timeRuler1 = new DevExpress.XtraScheduler.TimeRuler();
            this.scheduler = new DevExpress.XtraScheduler.SchedulerControl();
            this.schedulerDataStorage1 = new DevExpress.XtraScheduler.SchedulerDataStorage(this.components);
            this.myTimeRecordsItemInfoBindingSource = new System.Windows.Forms.BindingSource(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.scheduler)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.schedulerDataStorage1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.myTimeRecordsItemInfoBindingSource)).BeginInit();
            this.SuspendLayout();
            // 
            // scheduler
            // 
            this.scheduler.DataStorage = this.schedulerDataStorage1;
            this.scheduler.Dock = System.Windows.Forms.DockStyle.Fill;
            this.scheduler.Location = new System.Drawing.Point(0, 0);
            this.scheduler.Name = "scheduler";
            this.scheduler.OptionsCustomization.AllowAppointmentEdit = DevExpress.XtraScheduler.UsedAppointmentType.None;
            this.scheduler.OptionsCustomization.AllowAppointmentMultiSelect = false;
            this.scheduler.OptionsCustomization.AllowAppointmentResize = DevExpress.XtraScheduler.UsedAppointmentType.None;
            this.scheduler.OptionsCustomization.AllowDisplayAppointmentDependencyForm = DevExpress.XtraScheduler.AllowDisplayAppointmentDependencyForm.Always;
            this.scheduler.OptionsCustomization.AllowInplaceEditor = DevExpress.XtraScheduler.UsedAppointmentType.None;
            this.scheduler.OptionsRangeControl.AllowChangeActiveView = false;
            this.scheduler.OptionsView.NavigationButtons.Visibility = DevExpress.XtraScheduler.NavigationButtonVisibility.Never;
            this.scheduler.OptionsView.ResourceCategories.ShowAddButton = false;
            this.scheduler.OptionsView.ResourceCategories.ShowCloseButton = false;
            this.scheduler.Size = new System.Drawing.Size(437, 259);
            this.scheduler.Start = new System.DateTime(2020, 7, 31, 0, 0, 0, 0);
            this.scheduler.TabIndex = 0;
            this.scheduler.Text = "schedulerControl";
            this.scheduler.Views.AgendaView.Enabled = false;
            this.scheduler.Views.DayView.AllDayAreaScrollBarVisible = true;
            this.scheduler.Views.DayView.Appearance.TimeRuler.Font = new System.Drawing.Font("Tahoma", 6F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            this.scheduler.Views.DayView.Appearance.TimeRuler.Options.UseFont = true;
            this.scheduler.Views.DayView.AppointmentDisplayOptions.EndTimeVisibility = DevExpress.XtraScheduler.AppointmentTimeVisibility.Always;
            this.scheduler.Views.DayView.AppointmentDisplayOptions.StartTimeVisibility = DevExpress.XtraScheduler.AppointmentTimeVisibility.Always;
            this.scheduler.Views.DayView.NavigationButtonVisibility = DevExpress.XtraScheduler.NavigationButtonVisibility.Never;
            this.scheduler.Views.DayView.TimeRulers.Add(timeRuler1);
            this.scheduler.Views.GanttView.Enabled = false;
            this.scheduler.Views.MonthView.Enabled = false;
            this.scheduler.Views.TimelineView.Enabled = false;
            this.scheduler.Views.WeekView.Enabled = false;
            this.scheduler.Views.WorkWeekView.Enabled = false;
            // 
            // schedulerDataStorage1
            // 
            this.schedulerDataStorage1.AppointmentDependencies.AutoReload = false;
            this.schedulerDataStorage1.Appointments.CustomFieldMappings.Add(new DevExpress.XtraScheduler.AppointmentCustomFieldMapping("ItemId", "ItemId"));
            this.schedulerDataStorage1.Appointments.DataSource = this.myTimeRecordsItemInfoBindingSource;
            this.schedulerDataStorage1.Appointments.Mappings.Description = "Description";
            this.schedulerDataStorage1.Appointments.Mappings.End = "DateEnd";
            this.schedulerDataStorage1.Appointments.Mappings.Start = "DateStart";
            this.schedulerDataStorage1.Appointments.Mappings.Subject = "Subject";
            this.schedulerDataStorage1.Labels.Mappings.DisplayName = "Subject";
            this.schedulerDataStorage1.Labels.Mappings.Id = "ItemId";
            this.schedulerDataStorage1.Labels.Mappings.MenuCaption = "Subject";
            // 
            // myTimeRecordsItemInfoBindingSource
            // 
            this.myTimeRecordsItemInfoBindingSource.DataSource = typeof(Nortavex.Controls.Explorer.DesktopItemViews.Organizer.MyTimeRecordsItemInfo);
            // 
            // MyTimeRecordsDesktopItem
            // 
            this.Controls.Add(this.scheduler);
            this.Name = "MyTimeRecordsDesktopItem";
            this.Size = new System.Drawing.Size(437, 259);
            ((System.ComponentModel.ISupportInitialize)(this.scheduler)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.schedulerDataStorage1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.myTimeRecordsItemInfoBindingSource)).EndInit();
            this.ResumeLayout(false);

        }

        /// <summary>
        /// Treats an end at exactly 0:00 (hour and minute, seconds ignored) as the end of the
        /// previous day and returns midnight one day later. For example, an end of 0:00 becomes
        /// 0:00 of the next day, while an end of 0:30 is returned unchanged.
        /// </summary>
        public static DateTime FixMultiDayAppointmentEndDate(DateTime originalEndDate)
        {
            if (originalEndDate.Hour == 0 && originalEndDate.Minute == 0)
            {
                return originalEndDate.AddDays(1);
            }
            return originalEndDate;
        }

        #endregion
    }
}
