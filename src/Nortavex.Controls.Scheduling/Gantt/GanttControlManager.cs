/*
 * Hosts a DevExpress Gantt scheduler beside a resource tree inside one container control. It turns
 * the host's item lists into scheduler data and turns user edits back into events. LoadItems
 * copies items, resources and dependencies into private model objects and binds them to the
 * scheduler storage. Scrolling, resizing or toggling sub-projects goes through RefreshData, which
 * raises FetchData with the visible time range; the host can answer by calling LoadItems again.
 * Drags, resizes, deletes and double-clicks raise UpdateItem, RemoveItem or OpenItem, and for
 * updates and deletes a handler's Cancel flag decides whether the scheduler keeps the change.
 */
namespace Nortavex.Controls.Gantt {
    // The Nortavex namespace holds a TimeInterval of its own (times of day); this one is the
    // scheduler's.
    using TimeInterval = DevExpress.XtraScheduler.TimeInterval;

    using Nortavex.Controls.Gantt.Helpers;

    using global::OblaTec.BW2Browser;
    using global::OblaTec.BW2Browser.Forms;
    using global::Nortavex.Business;

    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using System.Windows.Forms;

    using DevExpress.Utils.Menu;
    using DevExpress.XtraEditors;
    using DevExpress.XtraScheduler;
    using DevExpress.XtraScheduler.Services;
    using DevExpress.XtraScheduler.UI;

    /// <summary>
    /// Creates and owns the controls and the storage it uses, so Dispose must be called to release
    /// them.
    /// </summary>
    public class GanttControlManager : IDisposable {
        #region Members

        private readonly ControlContainer _container;
        private readonly ImageList _printPreviewImageList;
        private readonly ContainerControl _containerControl;
        private readonly GanttAppointmentRenderer _renderer;
        private readonly ResourcesTree _resourcesTree;
        private readonly SchedulerControl _schedulerControl;
        private readonly SchedulerStorage _schedulerStorage;
        private readonly SplitContainerControl _splitContainerControl;

        private TimeScale _timeScale;
        /// <summary>
        /// Both LoadItems and RefreshData set this flag. When FetchDataOnlyOnce is true, it stops
        /// any further FetchData after the first load.
        /// </summary>
        private bool _dataAlreadyLoaded;
        /// <summary>
        /// Holds the splitter position until the setter or a user drag of the splitter replaces it.
        /// </summary>
        private int _splitterPosition = 300;
        /// <summary>
        /// In LoadItems, true gives one bar per GanttItem and false gives one locked bar per
        /// resource.
        /// </summary>
        private bool _showSubProjects = true;

        #endregion
        #region Properties
        internal global::OblaTec.BW2Browser.BusinessObjects.BusinessItem BusinessItem => _container.BusinessItem;
        /// <summary>
        /// These hold copies of the lists last passed to LoadItems. They are stored even when the
        /// scheduler was busy and the storage was not rebound.
        /// </summary>
        internal IEnumerable<GanttItem> Items { get; private set; }

        internal IEnumerable<GanttResourceItem> ResourceItems { get; private set; }

        internal IEnumerable<GanttItemDependency> ItemDependencies { get; private set; }

        public bool ShowSubProjects => _showSubProjects;

        /// <summary>
        /// When true, FetchData is raised only until data has been loaded once, by LoadItems or
        /// RefreshData. When false, every refresh fetches again.
        /// </summary>
        public bool FetchDataOnlyOnce { get; set; }

        /// <summary>
        /// The setter pushes the value to the control and to the field. Splitter drags by the user
        /// reach the field through OnSplitContainerControlSplitterPositionChanged.
        /// </summary>
        public int SplitterPosition {
            get { return _splitterPosition; }
            set {
                _splitContainerControl.SplitterPosition = value;
                _splitterPosition = value;
            }
        }

        /// <summary>
        /// This property is write-only. Disabling the outer container blocks input to both the tree
        /// and the scheduler, so no bar can be dragged, resized, deleted or opened.
        /// </summary>
        public bool IsReadOnly { set => _containerControl.Enabled = !value; }

        public TimeScale TimeScale {
            get {
                return _timeScale;
            }
            set {
                var schedulerTimeScale = _schedulerControl.GanttView.Scales;
                // BeginUpdate and EndUpdate batch the clear and the adds, so the Gantt view
                // rebuilds its header rows once rather than after each scale.
                schedulerTimeScale.BeginUpdate();
                schedulerTimeScale.Clear();
                // Each scale shows a coarser header row above the chosen unit, for example Week
                // shows months over weeks. Year shows a single year row, and unknown values
                // fall back to the Day layout.
                switch (value) {
                    case TimeScale.Day:
                        schedulerTimeScale.Add(new TimeScaleWeek());
                        schedulerTimeScale.Add(new TimeScaleDay());
                        break;
                    case TimeScale.Week:
                        schedulerTimeScale.Add(new TimeScaleMonth());
                        schedulerTimeScale.Add(new TimeScaleWeek());
                        break;
                    case TimeScale.Month:
                        schedulerTimeScale.Add(new TimeScaleQuarter());
                        schedulerTimeScale.Add(new TimeScaleMonth());
                        break;
                    case TimeScale.Quarter:
                        schedulerTimeScale.Add(new TimeScaleYear());
                        schedulerTimeScale.Add(new TimeScaleQuarter());
                        break;
                    case TimeScale.Year:
                        schedulerTimeScale.Add(new TimeScaleYear());
                        break;
                    default:
                        schedulerTimeScale.Add(new TimeScaleWeek());
                        schedulerTimeScale.Add(new TimeScaleDay());
                        break;
                }
                schedulerTimeScale.EndUpdate();
                _timeScale = value;
            }
        }

        public bool Visible {
            get { return _containerControl.Visible; }
            set { _containerControl.Visible = value; }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Each control is created here and never replaced. InitializeHelper.InitControls receives
        /// the controls before the split container is placed in the outer container and before any
        /// handler is attached.
        /// </summary>
        public GanttControlManager(ControlContainer container, TranslationHelper translationHelper, ImageList printPreviewImageList) {
            _container = container;
            _printPreviewImageList = printPreviewImageList;

            _containerControl = new ContainerControl();
            _schedulerStorage = new SchedulerStorage();
            _splitContainerControl = new SplitContainerControl();
            _resourcesTree = new ResourcesTree();
            _schedulerControl = new SchedulerControl(_schedulerStorage);

            InitializeHelper.InitControls(_schedulerControl, _resourcesTree, _splitContainerControl, _schedulerStorage, translationHelper);
            _containerControl.Controls.Add(_splitContainerControl);

            _schedulerControl.AllowAppointmentResize += OnSchedulerControlAllowAppointmentResize;
            _schedulerControl.AllowAppointmentDrag += OnSchedulerControlAllowAppointmentDrag;
            _schedulerControl.AppointmentResized += OnSchedulerControlAppointmentResized;
            _schedulerControl.AppointmentResizing += OnSchedulerControlAppointmentResizing;
            _schedulerControl.AppointmentDrag += OnSchedulerControlAppointmentDrag;
            _schedulerControl.AppointmentDrop += OnSchedulerControlAppointmentDrop;
            _schedulerControl.PopupMenuShowing += OnSchedulerControlPopupMenuShowing;
            _schedulerControl.AllowAppointmentDelete += OnSchedulerControlAllowAppointmentDelete;
            _schedulerControl.MoreButtonClicked += OnSchedulerControlMoreButtonClicked;
            _schedulerControl.VisibleIntervalChanged += OnSchedulerControlVisibleIntervalChanged;
            _schedulerControl.MouseDoubleClick += OnSchedulerControlMouseDoubleClick;

            _splitContainerControl.SplitterPositionChanged += OnSplitContainerControlSplitterPositionChanged;

            _renderer = new GanttAppointmentRenderer(_schedulerControl);

            _schedulerControl.Visible = true;
            _resourcesTree.Visible = true;

            // Hands the outer container control to the given ControlContainer, which also supplies
            // BusinessItem.
            _container.AddBox(_containerControl);
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Releases the renderer first, and the scheduler before the storage it was created with.
        /// </summary>
        public void Dispose()
        {
            _renderer.Dispose();

            _schedulerControl.Dispose();
            _resourcesTree.Dispose();
            _splitContainerControl.Dispose();
            _schedulerStorage.Dispose();
            _containerControl.Dispose();
        }

        /// <summary>
        /// Start and end come from the active view's visible intervals, so the range follows the
        /// current time scale and scroll position.
        /// </summary>
        public TimeInterval GetVisibleInterval() {
            DateTime start = _schedulerControl.ActiveView.GetVisibleIntervals().Start;
            DateTime end = _schedulerControl.ActiveView.GetVisibleIntervals().End;
            return new TimeInterval(start, end);
        }

        /// <summary>
        /// Setting Start scrolls the view. This can change the visible interval and so reach
        /// RefreshData through OnSchedulerControlVisibleIntervalChanged.
        /// </summary>
        public void GotoDate(DateTime date) {
            _schedulerControl.Start = date;
        }

        public void GotoToday() {
            _schedulerControl.Start = DateTime.Today;
        }

        /// <summary>
        /// The preview is built inside the action given to the business item's
        /// ExecuteAsInteractive, and the manager passes itself to the printing manager.
        /// </summary>
        public void ShowPrintPreview() {
            BusinessItem.ExecuteAsInteractive<IInteractive>(i =>
            {
                var gantPrintingManager = new GanttPrintingManager();
                gantPrintingManager.PrintPreview(this);
            }, null);
        }

        /// <summary>
        /// Stores copies of the three lists, then rebinds all three storage data sources, unless
        /// the scheduler is in the middle of a user operation.
        /// </summary>
        public void LoadItems(List<GanttItem> items, List<GanttResourceItem> resourceItems, List<GanttItemDependency> itemDependencies) {
            Items = items?.ToList();
            ResourceItems = resourceItems?.ToList();
            ItemDependencies = itemDependencies?.ToList();

            ISchedulerStateService schedulerStateService = _schedulerControl.Services.SchedulerState;

            // During a drag, resize, animation, in-place edit, modal form or open popup menu, the
            // method returns right after storing the lists. The old bars then stay on screen and
            // _dataAlreadyLoaded is not set.
            if (schedulerStateService.AreAppointmentsDragged ||
                schedulerStateService.IsAnimationActive ||
                schedulerStateService.IsAppointmentResized ||
                schedulerStateService.IsInplaceEditorOpened ||
                schedulerStateService.IsModalFormOpened ||
                schedulerStateService.IsPopupMenuOpened)
                return;

            List<ModelAppointment> modelAppointments = new List<ModelAppointment>();

            // With sub-projects shown, every GanttItem becomes one bar in its ResourceId row and
            // keeps its own drag and resize flags.
            if (_showSubProjects){
                modelAppointments = items.Select(item => new ModelAppointment {
                    Id = item.Id,
                    StartDate = item.StartDate,
                    EndDate = item.EndDate,
                    Title = item.Title,
                    ResourceId = item.ResourceId,
                    ItemType = item.Type,
                    PercentComplete = item.PercentComplete,
                    BusinessObjectId = item.BusinessObjectId,
                    AllowDrag = item.AllowDrag,
                    AllowResize = item.AllowResize
                }).ToList();
            }
            else{
                // Otherwise each resource becomes one Subproject bar spanning its own start and
                // end. The bar sits in the resource's own row because ResourceId equals Id, and it
                // has zero progress with drag and resize turned off.
                modelAppointments = resourceItems.Select(item => new ModelAppointment {
                    Id = item.Id,
                    StartDate = item.StartDate,
                    EndDate = item.EndDate,
                    Title = item.Title,
                    ResourceId = item.Id,
                    ItemType = GanttItemType.Subproject,
                    PercentComplete = 0,
                    BusinessObjectId = item.Id,
                    AllowDrag = false,
                    AllowResize = false
                }).ToList();
            }

            // Resources are ordered by Order ascending, so a resource with Order 1.5 comes between
            // those with 1 and 2.
            var modelResource = resourceItems.Select(item => new ModelResource
            {
                Id = item.Id,
                StartDate = item.StartDate,
                EndDate = item.EndDate,
                Title = item.Title,
                ParentId = item.ParentId,
                Order = item.Order
            }).OrderBy(x => x.Order).ToList();

            var modelAppointmentDependency = itemDependencies.Select(item => new ModelAppointmentDependency
            {
                ParentId = item.ParentId,
                DependentId = item.DependentId
            }).ToList();

            // Both controls stay in update mode while the three data sources are swapped, so they
            // redraw once after all three are replaced.
            _schedulerControl.BeginUpdate();
            _resourcesTree.BeginUpdate();

            _schedulerStorage.Appointments.DataSource = modelAppointments;
            _schedulerStorage.AppointmentDependencies.DataSource = modelAppointmentDependency;
            _schedulerStorage.Resources.DataSource = modelResource;

            _schedulerControl.EndUpdate();
            _resourcesTree.EndUpdate();

            _dataAlreadyLoaded = true;
        }

        /// <summary>
        /// Returns early when neither position nor size changed. Only a size change triggers
        /// RefreshData, and only while the container is visible.
        /// </summary>
        public void Resize(Point position, Size size) {
            if (_containerControl.Location == position && _containerControl.Size == size)
                return;

            bool sizeChanged = _containerControl.Size != size;

            _schedulerControl.BeginUpdate();
            _containerControl.Location = position;
            _containerControl.Size = size;

            // Shows one resource row per 50 pixels of height, by integer division. A height of 420
            // gives 8 rows, and a height of 49 gives 0.
            _schedulerControl.GanttView.ResourcesPerPage = size.Height / 50;

            _schedulerControl.EndUpdate();

            if (_containerControl.Visible && sizeChanged)
                RefreshData();
        }

        public void UpdateShowSubProjects(bool showSubProjects)
        {
            _showSubProjects = showSubProjects;

            RefreshData();
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Captures the container as drawn, at its full width and height, with the resource
        /// navigator, the date scroll bar and the tree scroll bars hidden during the capture. The
        /// finally block sets them back to Auto and visible even if drawing throws.
        /// </summary>
        private Bitmap GetBitmap() {
            try {
                _schedulerControl.ResourceNavigator.Visibility = ResourceNavigatorVisibility.Never;
                _schedulerControl.DateTimeScrollBar.Visible = false;
                _resourcesTree.HorzScrollVisibility = DevExpress.XtraTreeList.ScrollVisibility.Never;
                _resourcesTree.VertScrollVisibility = DevExpress.XtraTreeList.ScrollVisibility.Never;

                Bitmap bitmap = new Bitmap(_containerControl.Width, _containerControl.Height);
                _containerControl.DrawToBitmap(bitmap, _containerControl.ClientRectangle);
                return bitmap;
            }
            finally {
                _schedulerControl.ResourceNavigator.Visibility = ResourceNavigatorVisibility.Auto;
                _schedulerControl.DateTimeScrollBar.Visible = true;
                _resourcesTree.HorzScrollVisibility = DevExpress.XtraTreeList.ScrollVisibility.Auto;
                _resourcesTree.VertScrollVisibility = DevExpress.XtraTreeList.ScrollVisibility.Auto;
            }
        }

        /// <summary>
        /// Raises FetchData for the current visible range when IsNeedFetchingData allows it, then
        /// marks data as loaded. With FetchDataOnlyOnce, a later call therefore does not fetch
        /// again, whether or not the handler called LoadItems.
        /// </summary>
        private void RefreshData(){
            if (!IsNeedFetchingData()) 
                return;

            TimeInterval interval = GetVisibleInterval();
            OnFetchData(new FetchDataEventArgs(interval.Start, interval.End));
            _dataAlreadyLoaded = true;
        }

        private bool IsNeedFetchingData() {
            if (!FetchDataOnlyOnce) 
                return true;

            return !_dataAlreadyLoaded;
        }

        #endregion

        #region Event handling

        /// <summary>
        /// Keeps the field in step when the user drags the splitter, so the getter reports the live
        /// position.
        /// </summary>
        private void OnSplitContainerControlSplitterPositionChanged(object sender, EventArgs e) {
            _splitterPosition = _splitContainerControl.SplitterPosition;
        }

        private void OnSchedulerControlVisibleIntervalChanged(object sender, EventArgs e) {
            RefreshData();
        }

        /// <summary>
        /// Asks RemoveItem subscribers before the scheduler deletes the bar, and a handler that
        /// sets Cancel keeps it. The cast requires the appointment Id to hold a long, as
        /// ModelAppointment.Id does.
        /// </summary>
        private void OnSchedulerControlAllowAppointmentDelete(object sender, AppointmentOperationEventArgs e)
        {
            var removeItemEventArgs = new RemoveItemEventArgs
            {
                Id = (long)e.Appointment.Id,
                BusinessObjectId = e.Appointment.GetBusinessObjectId(),
                ItemType = e.Appointment.GetItemType()
            };

            OnRemoveItem(removeItemEventArgs);

            e.Allow= !removeItemEventArgs.Cancel;
        }

        /// <summary>
        /// This only ever turns Allow off. An item's false flag overrides the scheduler, while true
        /// leaves the scheduler's own decision in place.
        /// </summary>
        private void OnSchedulerControlAllowAppointmentDrag(object sender, AppointmentOperationEventArgs e) {
            if (!e.Appointment.GetAllowDrag())
                e.Allow = false;
        }

        private void OnSchedulerControlAllowAppointmentResize(object sender, AppointmentOperationEventArgs e) {
            if (!e.Appointment.GetAllowResize())
                e.Allow = false;
        }

        /// <summary>
        /// Bars may move in time but not between resource rows. The drop handler repeats the same
        /// check.
        /// </summary>
        private void OnSchedulerControlAppointmentDrag(object sender, AppointmentDragEventArgs e) {
            if (e.EditedAppointment.ResourceId != e.SourceAppointment.ResourceId)
                e.Allow = false;
        }

        /// <summary>
        /// Reports a finished move with both the old and the new times. If a subscriber sets
        /// Cancel, Allow becomes false and the scheduler does not keep the move.
        /// </summary>
        private void OnSchedulerControlAppointmentDrop(object sender, AppointmentDragEventArgs e) {
            if (e.EditedAppointment.ResourceId != e.SourceAppointment.ResourceId) {
                e.Allow = false;
                return;
            }

            var businessObjectId = e.EditedAppointment.GetBusinessObjectId();
            var id = (long)e.EditedAppointment.Id;

            var updateItemEventArgs = new UpdateItemEventArgs
            {
                BusinessObjectId = businessObjectId,
                Id = id,
                NewEndDate = e.EditedAppointment.End,
                NewStartDate = e.EditedAppointment.Start,
                OldEndDate = e.SourceAppointment.End,
                OldStartDate = e.SourceAppointment.Start,
                ItemType = e.EditedAppointment.GetItemType()
            };

            OnUpdateItem(updateItemEventArgs);
            e.Allow = !updateItemEventArgs.Cancel;
        }

        /// <summary>
        /// Marks the click as handled, so the scheduler skips its default action for the more
        /// button.
        /// </summary>
        private void OnSchedulerControlMoreButtonClicked(object sender, MoreButtonClickedEventArgs e) {
            e.Handled = true;
        }

        private void OnSchedulerControlMouseDoubleClick(object sender, MouseEventArgs e) {
            if (!_schedulerControl.SelectedAppointments.Any()) 
                return;

            var appointment = _schedulerControl.SelectedAppointments.First();

            OnOpenItem(new OpenItemEventArgs()
            {
                Id = (long)appointment.Id,
                BusinessObjectId = appointment.GetBusinessObjectId(),
                ItemType =  appointment.GetItemType()
            });
        }

        /// <summary>
        /// Empties the context menu each time it opens, so right-clicking offers no commands. The
        /// cast requires the menu to be a DXSubMenuItem.
        /// </summary>
        private void OnSchedulerControlPopupMenuShowing(object sender, PopupMenuShowingEventArgs e) {
            ((DXSubMenuItem)e.Menu).Items.Clear();
        }

        /// <summary>
        /// Runs when a resize ends. RestoreOriginalTime first adjusts the edited times, and
        /// UpdateItem then receives those adjusted times next to the source times. Cancel turns
        /// Allow off, and Handled is set to true in either case.
        /// </summary>
        private void OnSchedulerControlAppointmentResized(object sender, AppointmentResizeEventArgs appointmentResizeEventArgs) {
            var businessObjectId = appointmentResizeEventArgs.EditedAppointment.GetBusinessObjectId();
            var id = (long)appointmentResizeEventArgs.EditedAppointment.Id;

            RestoreOriginalTime(appointmentResizeEventArgs);

            var updateItemEventArgs = new UpdateItemEventArgs
            {
                BusinessObjectId = businessObjectId,
                Id = id,
                NewEndDate = appointmentResizeEventArgs.EditedAppointment.End,
                NewStartDate = appointmentResizeEventArgs.EditedAppointment.Start,
                OldEndDate = appointmentResizeEventArgs.SourceAppointment.End,
                OldStartDate = appointmentResizeEventArgs.SourceAppointment.Start,
                ItemType = appointmentResizeEventArgs.SourceAppointment.GetItemType()
            };

            OnUpdateItem(updateItemEventArgs);

            appointmentResizeEventArgs.Allow = !updateItemEventArgs.Cancel;
            appointmentResizeEventArgs.Handled = true;
        }

        /// <summary>
        /// Applies the same time adjustment on every step of the drag, so the live bar matches the
        /// times the final resize reports.
        /// </summary>
        private void OnSchedulerControlAppointmentResizing(object sender, AppointmentResizeEventArgs appointmentResizeEventArgs) {
          RestoreOriginalTime(appointmentResizeEventArgs);
        }

        /// <summary>
        /// When a resized edge lands on midnight, this keeps that edge's original time of day. For
        /// a start resize, the end is also reset to the source end. Each edge is clamped so the
        /// start never passes the end and the end never passes the start.
        /// </summary>
        private void RestoreOriginalTime(AppointmentResizeEventArgs appointmentResizeEventArgs) {
          switch (appointmentResizeEventArgs.ResizedSide) {
            case ResizedSide.AtStartTime: {
              var newDateTime = appointmentResizeEventArgs.EditedAppointment.Start;
              var oldTime = appointmentResizeEventArgs.SourceAppointment.Start;

              // Example: an old start of 08:30 dragged to midnight on day D becomes D at 08:30.
              var replacedDateTime = ReplaceTimeInDateTime(newDateTime, oldTime, ResizedSide.AtStartTime);

              // The start is clamped to the edited end. For example, a start of 08:30 on a day
              // whose edited end is 06:00 becomes 06:00.
              if (replacedDateTime > appointmentResizeEventArgs.EditedAppointment.End)
                replacedDateTime = appointmentResizeEventArgs.EditedAppointment.End;

              appointmentResizeEventArgs.EditedAppointment.Start = replacedDateTime;
              appointmentResizeEventArgs.EditedAppointment.End = appointmentResizeEventArgs.SourceAppointment.End;
            } break;
            case ResizedSide.AtEndTime: {
              var newDateTime = appointmentResizeEventArgs.EditedAppointment.End;
              var oldTime = appointmentResizeEventArgs.SourceAppointment.End;

              // Example: an old end of 17:00 dragged to midnight at the start of day D+1 becomes D
              // at 17:00, since a midnight end closes the previous day.
              var replacedDateTime = ReplaceTimeInDateTime(newDateTime, oldTime, ResizedSide.AtEndTime);

              // Clamps the end so it never falls before the edited start.
              if (replacedDateTime < appointmentResizeEventArgs.EditedAppointment.Start)
                replacedDateTime = appointmentResizeEventArgs.EditedAppointment.Start;

              appointmentResizeEventArgs.EditedAppointment.End = replacedDateTime;
            }
            break;
          }
        }

        /// <summary>
        /// Returns newDateTime unchanged when it already has a time of day, or when the old value
        /// was itself at midnight. Otherwise it puts the old hour, minute and second onto the new
        /// date, one day earlier for an end edge. Milliseconds are not carried over.
        /// </summary>
        private DateTime ReplaceTimeInDateTime(DateTime newDateTime, DateTime oldTime, ResizedSide resizedSide) {
          if (newDateTime.Hour != 0 || newDateTime.Minute != 0 || newDateTime.Second != 0)
            return newDateTime;

          if (oldTime.Hour== 0 && oldTime.Minute == 0 && oldTime.Second == 0)
            return newDateTime;

          var daysAdded = 0;

          if (resizedSide == ResizedSide.AtEndTime)
            daysAdded = -1;

          return new DateTime(newDateTime.Year, newDateTime.Month, newDateTime.Day, oldTime.Hour, oldTime.Minute, oldTime.Second).AddDays(daysAdded);
        }
        #endregion

        #region Event declarations

        /// <summary>
        /// RefreshData raises FetchData with the visible range. The other three events carry the
        /// bar's Id, BusinessObjectId and ItemType.
        /// </summary>
        public event EventHandler<FetchDataEventArgs> FetchData;
        public event EventHandler<OpenItemEventArgs> OpenItem;
        public event EventHandler<RemoveItemEventArgs> RemoveItem;
        public event EventHandler<UpdateItemEventArgs> UpdateItem;

        #endregion
        #region Event hooks

        /// <summary>
        /// Each hook raises its event only when there are subscribers. Subclasses can override a
        /// hook to act before or instead of the subscribers.
        /// </summary>
        protected virtual void OnFetchData(FetchDataEventArgs e)
        {
            FetchData?.Invoke(this, e);
        }

        protected virtual void OnOpenItem(OpenItemEventArgs e)
        {
            OpenItem?.Invoke(this, e);
        }

        protected virtual void OnRemoveItem(RemoveItemEventArgs e)
        {
            RemoveItem?.Invoke(this, e);
        }

        protected virtual void OnUpdateItem(UpdateItemEventArgs e)
        {
            UpdateItem?.Invoke(this, e);
        }

        #endregion
        #region Model classes

        /// <summary>
        /// A flat row bound to the appointment storage in LoadItems. Its values come from a
        /// GanttItem, or from a resource when sub-projects are hidden.
        /// </summary>
        private class ModelAppointment
        {
            public long BusinessObjectId { get; set; }

            public DateTime? EndDate { get; set; }

            public long Id { get; set; }

            public GanttItemType ItemType { get; set; }

            public double PercentComplete { get; set; }

            public long ResourceId { get; set; }

            public DateTime? StartDate { get; set; }

            public bool AllowDrag { get; set; }

            public bool AllowResize { get; set; }

            /// <summary>
            /// Returns the item type cast to int, recomputed on every read.
            /// </summary>
            public int Status => (int)ItemType;

            public string Title { get; set; }
        }

        /// <summary>
        /// A dependency row bound to the storage's appointment dependencies. Its Ids are copied
        /// unchanged from GanttItemDependency.
        /// </summary>
        private class ModelAppointmentDependency
        {
            public long DependentId { get; set; }

            public long ParentId { get; set; }
        }

        /// <summary>
        /// A resource row bound to the resource storage. LoadItems sorts these rows by Order before
        /// binding.
        /// </summary>
        private class ModelResource
        {
            public DateTime? EndDate { get; set; }

            public long Id { get; set; }

            public long ParentId { get; set; }

            public DateTime? StartDate { get; set; }

            public string Title { get; set; }

            public double Order { get; set; }
        }

        #endregion
    }
}
