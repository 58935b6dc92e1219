/*
 * Hosts a Gantt chart inside the host form framework and connects it to the form through control
 * events. The constructor builds a hidden GanttControlManager, subscribes to its fetch, update,
 * open and remove events, and creates a main toolbar and a filter toolbar. OnAppear shows the
 * manager and triggers the first load. Every data request goes through LoadData, whether it comes
 * from a refresh, a filter change or the manager asking for a date range; LoadData raises
 * RefreshingData and passes whatever the form supplies back to the manager. Chart actions become
 * OpenItem, UpdateItem or RemoveItem events whose Cancel flag flows back to the manager. Layout
 * stacks the main toolbar, the filter toolbar and then the chart, and the time scale and splitter
 * position persist in user settings under keys prefixed with GUID.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Control = OblaTec.BW2Browser.Forms.Control;
using ControlContainer = OblaTec.BW2Browser.Forms.ControlContainer;
using ControlEventArg = OblaTec.BW2Browser.Forms.ControlEventArg;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;
using ToolBar = OblaTec.BW2Browser.Controls.ToolBar;
using DevExpress.XtraEditors;
using DevExpress.XtraScheduler;
using Nortavex.Controls.Extensions;
using Nortavex.Controls.Gantt.Helpers;
using Nortavex.Controls.Helpers;
using BW2Application = OblaTec.BW2Browser.Application;
using BW2Portal = OblaTec.BW2Browser.Portal;

namespace Nortavex.Controls.Gantt
{
    /// <summary>
    /// Implements IFilterable by forwarding each filter question to the form as a control event.
    /// </summary>
    public class GanttControl : Control, IFilterable
    {
        public GanttControl(ControlContainer container) : base(container)
        {
            // Container is dereferenced immediately below to get the portal, so a null container
            // is rejected up front.
            if (container == null)
            {
                throw new ArgumentNullException("container");
            }
            _portal = container.App.Portal;

            EditItemGUID = "9e61d255-5ccd-4b5e-88b0-d799cd172c36";

            var printPreviewImageList = ImageHelper.CreatePrintPreviewImageList(_portal);
            // The manager starts hidden; OnAppear makes it visible and OnDisappear hides it again.
            // It receives translations and a print preview image list, both built from the portal.
            _ganttControlManager = new GanttControlManager(container, new TranslationHelper(_portal), printPreviewImageList)
            {
                Visible = false
            };

            // These four subscriptions are the only path from chart interaction back to the form;
            // each handler converts the manager's arguments into a control event.
            _ganttControlManager.FetchData += OnGanttControlManagerFetchData;
            _ganttControlManager.UpdateItem += OnGanttControlManagerUpdateItem;
            _ganttControlManager.OpenItem += OnGanttControlManagerOpenItem;
            _ganttControlManager.RemoveItem += OnGanttControlManagerRemoveItem;
            
            // Both bars are only created here; their items are added in OnAppear and their
            // geometry is set by OnResize.
            InitToolBar();
            InitFilterToolbar();
        }

        /// <summary>
        /// Read only in ConfigurateToolbar: in ProjectsAndSubprojects mode the toolbar gets an
        /// extra checkbox for showing sub-projects.
        /// </summary>
        public DisplayMode DisplayMode { get; set; }

        /// <summary>
        /// Passes straight through to the manager, so it needs the manager that OnDispose sets to
        /// null.
        /// </summary>
        public bool FetchDataOnlyOnce
        {
            get => _ganttControlManager.FetchDataOnlyOnce;
            set => _ganttControlManager.FetchDataOnlyOnce = value;
        }

        public FilterToolbar FilterToolbar { get; private set; }

        /// <summary>
        /// Each IFilterable query below follows one pattern: it raises an event and uses the answer
        /// only if a form handler marked it Handled, otherwise it returns null.
        /// </summary>
        public string FilterKeys()
        {
            var onFilterWizardEvent = new OnFilterKeys();
            Container.RaiseControlEvent(this, onFilterWizardEvent);
            return onFilterWizardEvent.Handled ? onFilterWizardEvent.FilterKeys : null;
        }

        public string FilterWizardConfigurationKey()
        {
            var onFilterWizardEvent = new OnFilterWizardKey();
            Container.RaiseControlEvent(this, onFilterWizardEvent);
            return onFilterWizardEvent.Handled ? onFilterWizardEvent.FilterWizardKey : null;
        }

        public string IDColumn()
        {
            var onFilterIDColumnEvent = new OnFilterIDColumn();
            Container.RaiseControlEvent(this, onFilterIDColumnEvent);
            return onFilterIDColumnEvent.Handled ? onFilterIDColumnEvent.FilterIDColumn : null;
        }

        public bool IsMatching(string key)
        {
            var onFilterMatchingEvent = new OnFilterMatching
            {
                Key = key
            };
            Container.RaiseControlEvent(this, onFilterMatchingEvent);
            // If no handler answers, only a null or empty key counts as matching, so "" gives true
            // and "A1" gives false.
            return onFilterMatchingEvent.Handled ? onFilterMatchingEvent.IsFilterMatching : string.IsNullOrEmpty(key);
        }

        public override void OnRefreshData()
        {
            LoadData();
        }
        protected override void OnAppear(bool firstTime)
        {
            base.OnAppear(firstTime);

            // Toolbar items are rebuilt on every appearance, which also refreshes the sub-projects
            // checkbox from the manager's current state.
            ConfigurateToolbar();
            _ganttControlManager.Visible = true;

            // InitFilterToolbar sets this flag to true; it is cleared here on appearance.
            if (FilterToolbar.IgnoreRefresh)
            {
                FilterToolbar.IgnoreRefresh = false;
            }

            // Calling the selection-changed handler directly raises OnFilterSelectionChanged,
            // copies the bar's current filters and loads data, so each appearance reloads the
            // chart.
            FilterToolbarOnSelectedFilterChanged(FilterToolbar);
        }

        protected override void OnDisappear()
        {
            base.OnDisappear();

            _ganttControlManager.Visible = false;
        }

        protected override void OnDispose()
        {
            // Children are disposed and set to null before base.OnDispose; the null checks make a
            // second call skip them.
            if (_toolBar != null)
            {
                _toolBar.Dispose();
                _toolBar = null;
            }

            if (FilterToolbar != null)
            {
                FilterToolbar.Dispose();
                FilterToolbar = null;
            }

            if (_ganttControlManager != null)
            {
                _ganttControlManager.Dispose();
                _ganttControlManager = null;
            }

            base.OnDispose();
        }

        protected override void OnEnterEditmode()
        {
            // The chart is read-only while the form is in edit mode and becomes writable again in
            // OnLeaveEditmode.
            _ganttControlManager.IsReadOnly = true;
            base.OnEnterEditmode();
        }
        protected override void OnLayout()
        {
            base.OnLayout();
            // User settings are loaded at most once, before the first resize pass, so a restored
            // splitter position and time scale are already in place when the chart is laid out.
            LoadUserSettings();
            OnResizeFix();
        }

        protected override void OnLeaveEditmode()
        {
            _ganttControlManager.IsReadOnly = false;
            base.OnLeaveEditmode();
        }

        protected override void OnMove(ref Point position, ref Size size)
        {
            // Only repositions the bars: the main toolbar goes at the top and the filter bar
            // directly under it, or at the top when the main toolbar is hidden. The chart is
            // placed by OnResize.
            var toolBarHeight = 0;
            if (_toolBar != null && _toolBar.Visible)
            {
                toolBarHeight = _toolBar.Size.Height;
                _toolBar.Position = new Point(0, 0);
            }

            if (FilterToolbar != null && FilterToolbar.Visible)
            {
                FilterToolbar.Position = new Point(0, toolBarHeight);
            }
        }

        protected override void OnResize(ref Point position, ref Size size)
        {
            // The chart keeps the given X; its Y and height are derived from the bars above it.
            var gantPositionX = position.X;

            ResizeToolBar(position, size);

            // toolBarHeight is read after ResizeToolBar, so it already holds the height for the
            // new width.
            var toolBarHeight = 0;
            var gantHeightCorrection = 0;
            if (_toolBar != null && _toolBar.Visible)
            {
                toolBarHeight = _toolBar.Size.Height;
                gantHeightCorrection = _toolBar.Size.Height;
                _toolBar.Size = new Size(size.Width, _toolBar.CalculateHeight(size.Width));
                if (FilterToolbar != null && FilterToolbar.Visible)
                {
                    var toolbarTop = 0;
                    if (_toolBar != null && _toolBar.Visible)
                    {
                        toolbarTop = toolBarHeight;
                    }
                    FilterToolbar.Position = new Point(0, toolbarTop);
                    FilterToolbar.Size = new Size(size.Width, FilterToolbar.CalculateHeight(size.Width));
                    gantHeightCorrection += FilterToolbar.Size.Height;
                }
            }

            // Example: with size 800 × 500, a 30-high toolbar and a 24-high filter bar, both
            // visible, the correction is 30 + 24 = 54, so the chart is placed at Y 54 with size
            // 800 × 446.
            var filterToolBarHeight = AddFilterToolBarHeight();
            var gantPositionY = filterToolBarHeight;
            _ganttControlManager.Resize(new Point(gantPositionX, gantPositionY), new Size(size.Width, size.Height - gantHeightCorrection));
        }
        protected override void OnSaveUserSettings()
        {
            // The time scale is stored as its integer value. Keys are GUID plus a suffix so that
            // RestoreLayout can remove them by prefix.
            try
            {
                UserSettings.SetValue(GUID + "TimeScale", (int)_ganttControlManager.TimeScale);
                UserSettings.SetValue(GUID + "SplitterPosition", _ganttControlManager.SplitterPosition);
                UserSettings.Write();
            }
            catch (Exception e)
            {
                // A failed write is logged and all of this control's stored settings are removed,
                // so the next load keeps the manager's current values instead of partial ones.
                _portal.Trace.Log(e, this);
                RestoreLayout();
            }
        }

        protected override void OnGetLayoutStream(ref BinaryWriter writer)
        {
            base.OnGetLayoutStream(ref writer);
            // The base layout is followed by a format version number, currently 1.
            const int version = 1;
            writer.Write(version);
        }
        private void LoadData(FetchDataEventArgs fetchDataEventArgs = null)
        {
            // IgnoreRefresh guards against reentry: a request that arrives while a load or
            // RestoreLayout is running is dropped, not queued.
            if (IgnoreRefresh)
                return;

            try
            {
                IgnoreRefresh = true;
                Container.App.Hourglass();

                // Without arguments, the range is the manager's currently visible interval; a
                // FetchData request replaces it with the range the manager asked for.
                var interval = _ganttControlManager.GetVisibleInterval();
                var startDate = interval.Start;
                var endtDate = interval.End;

                if (fetchDataEventArgs != null)
                {
                    startDate = fetchDataEventArgs.StartDate;
                    endtDate = fetchDataEventArgs.EndDate;
                }
                
                // The current filter list goes along, together with the sub-projects flag, so the
                // form can build its query; the filter list is null before the first filter
                // selection.
                var refreshingDataEvent = new RefreshingData
                {
                    StartDate = startDate,
                    EndDate = endtDate,
                    Filters = _selectedFilters,
                    ShowSubProjects = _ganttControlManager.ShowSubProjects
                };

                Container.RaiseControlEvent(this, refreshingDataEvent);

                // Items are replaced only when a handler answered; an unhandled event leaves the
                // chart as it was.
                if (refreshingDataEvent.Handled)
                {
                    _ganttControlManager.LoadItems(refreshingDataEvent.Items, refreshingDataEvent.ResourceItems, refreshingDataEvent.ItemDependencies);
                }
            }
            catch (Exception e)
            {
                // Failures are logged and swallowed; the finally block always ends the hourglass
                // and clears the guard so later loads are not blocked.
                _portal.Trace.Log(e, this);
            }
            finally
            {
                Container.App.EndHourglass();
                IgnoreRefresh = false;
            }
        }
        private void LoadUserSettings()
        {
            // The flag is set only after both reads succeed. After a failure, RestoreLayout has
            // removed the keys, so the next OnLayout tries again and finds none.
            if(_hasUserSettingsBeenLoaded) 
                return;

            try
            {
                if (UserSettings.KeyExists(GUID + "TimeScale"))
                {
                    // OnSaveUserSettings stores the scale as an int, and it is cast back to the
                    // enum here.
                    _ganttControlManager.TimeScale = (TimeScale)UserSettings.GetInteger(GUID + "TimeScale");
                }

                if (UserSettings.KeyExists(GUID + "SplitterPosition"))
                {
                    _ganttControlManager.SplitterPosition = UserSettings.GetInteger(GUID + "SplitterPosition");
                }
                _hasUserSettingsBeenLoaded = true;
            }
            catch (Exception e)
            {
                _portal.Trace.Log(e, this);
                RestoreLayout();
            }
        }

        private void OnGanttControlManagerFetchData(object sender, FetchDataEventArgs e)
        {
            // The manager's own start and end dates override the visible interval inside LoadData.
            LoadData(e);
        }
        private void OnGanttControlManagerOpenItem(object sender, OpenItemEventArgs e)
        {
            var controlEvent = new OpenItem
            {
                Id = e.Id,
                BusinessObjectId = e.BusinessObjectId,
                ItemType = e.ItemType
            };
            // The prompt key names the message shown to ordinary users when the form's handler
            // throws.
            TryRaiseControlEvent(controlEvent, e, "CalendarCouldNotOpenItem");
        }

        private void OnGanttControlManagerRemoveItem(object sender, RemoveItemEventArgs e)
        {
            var controlEvent = new RemoveItem
            {
                Id = e.Id,
                BusinessObjectId = e.BusinessObjectId,
                ItemType = e.ItemType
            };
            TryRaiseControlEvent(controlEvent, e, "CalendarCouldNotDeleteItem");
        }

        private void OnGanttControlManagerUpdateItem(object sender, UpdateItemEventArgs e)
        {
            var controlEvent = new UpdateItem
            {
                NewStartDate = e.NewStartDate,
                NewEndDate = e.NewEndDate,
                OldStartDate = e.OldStartDate,
                OldEndDate = e.OldEndDate,
                Id = e.Id,
                BusinessObjectId = e.BusinessObjectId,
                ItemType = e.ItemType
            };
            TryRaiseControlEvent(controlEvent, e, "BW2CouldNotSaveItem");
        }
        /// <summary>
        /// Shared by the open, remove and update handlers, with the form's handler running inside
        /// ExecuteAsInteractive. A handled event copies its Cancel flag into the manager's
        /// arguments; an unhandled one leaves the manager's Cancel unchanged.
        /// </summary>
        private void TryRaiseControlEvent<TControlEvent, TGanttEvent>(
            TControlEvent controlEvent, 
            TGanttEvent ganttEvent, 
            string promptKey)
            where TControlEvent : BaseItemControlEventArg 
            where TGanttEvent : BaseItemEventArgs
        {
            Container.BusinessItem.ExecuteAsInteractive<IInteractive>(i =>
            {
                try
                {
                    Container.RaiseControlEvent(this, controlEvent);
                    if (controlEvent.Handled)
                    {
                        ganttEvent.Cancel = controlEvent.Cancel;
                    }
                }
                catch (Exception e)
                {
                    // Any exception cancels the chart operation and is rethrown as a BW2Exception:
                    // solution developers get the raw message, everyone else gets the prompt key.
                    ganttEvent.Cancel = true;
                    throw new BW2Exception(IsUserSolutionDeveloper() ? e.Message : promptKey, e);
                }

            }, this);
        }
        /// <summary>
        /// Reruns OnResize on the current geometry and writes the values back; it is used after
        /// layout and whenever a toolbar changes size or visibility.
        /// </summary>
        private void OnResizeFix()
        {
            var position = Position;
            var size = Size;
            OnResize(ref position, ref size);
            Position = position;
            Size = size;
        }
        private void RestoreLayout()
        {
            try
            {
                // IgnoreRefresh is held while the prefixed values are removed and is always
                // cleared afterwards, even if it was already set before the call.
                IgnoreRefresh = true;
                UserSettings.RemoveAllValuesByPrefix(GUID);
            }
            finally
            {
                IgnoreRefresh = false;
            }
        }

        protected override void OnMenuItemClickInternal(MenuItem sender, MouseButtons button)
        {
            base.OnMenuItemClickInternal(sender, button);

            switch (sender.Key)
            {
                case PAGE_PREVIEW_MENU_KEY:
                    _ganttControlManager.ShowPrintPreview();
                    break;
                case DAY_MENU_KEY:
                    _ganttControlManager.TimeScale = TimeScale.Day;
                    break;
                case WEEK_MENU_KEY:
                    _ganttControlManager.TimeScale = TimeScale.Week;
                    break;
                case MONTH_MENU_KEY:
                    _ganttControlManager.TimeScale = TimeScale.Month;
                    break;
                case QUARTER_MENU_KEY:
                    _ganttControlManager.TimeScale = TimeScale.Quarter;
                    break;
                case DATE_TODAY_MENU_KEY:
                    _ganttControlManager.GotoToday();
                    break;
                case JUMPTODATE_MENU_KEY:
                    // The dialog starts on today with no range limit; a result of
                    // DateTime.MinValue counts as no choice and leaves the view unchanged.
                    var gotoDate = BW2Application.InputDate(Container.BusinessItem, "Date", DateTime.Today, DateTime.MinValue, DateTime.MaxValue, "Date", "msgbox2", null);
                    if (gotoDate > DateTime.MinValue)
                    {
                        // .Date drops any time part before navigating.
                        _ganttControlManager.GotoDate(gotoDate.Date);
                    }
                    break;
                case SHOW_SUB_PROJECTS_MENU_KEY:
                    // The checkbox's new checked state is passed on; the manager keeps the flag
                    // that LoadData later sends in RefreshingData.
                    _ganttControlManager.UpdateShowSubProjects(sender.Checked);
                    break;
            }
        }

        /// <summary>
        /// Sums the heights of whichever of the two bars are visible; OnResize uses the result as
        /// the chart's top edge.
        /// </summary>
        private int AddFilterToolBarHeight()
        {
            var toolbarHeight = 0;
            if (_toolBar != null && _toolBar.Visible)
            {
                toolbarHeight += _toolBar.Size.Height;
            }

            if (FilterToolbar != null && FilterToolbar.Visible)
            {
                toolbarHeight += FilterToolbar.Size.Height;
            }

            return toolbarHeight;
        }

        private void ConfigureMenuItems()
        {
            var menuItem = MenuItem;
            // The menu is cleared and rebuilt each time, so repeated OnAppear calls add no
            // duplicates. The sub-projects item is added in ConfigurateToolbar, not here.
            menuItem.Clear();
            menuItem.Add(PAGE_PREVIEW_MENU_KEY, PAGE_PREVIEW_MENU_KEY, "saveandpreview", "");
            menuItem.Add(DATE_TODAY_MENU_KEY, "Today", "ClbAppointmentsToday", "");
            menuItem.Add(JUMPTODATE_MENU_KEY, JUMPTODATE_MENU_KEY, "ClbAppointmentSelectDay", JUMPTODATE_MENU_KEY);
            menuItem.Add(DAY_MENU_KEY, DAY_MENU_KEY, "calendar_day", "");
            menuItem.Add(WEEK_MENU_KEY, WEEK_MENU_KEY, "calendar_week", "");
            menuItem.Add(MONTH_MENU_KEY, MONTH_MENU_KEY, "calendar_month", "");
            menuItem.Add(QUARTER_MENU_KEY, QUARTER_MENU_KEY, "calendar_year", "");
        }

        private void ConfigurateToolbar()
        {
            if (_toolBar == null)
                return;

            // Updates are suspended while the bar is rebuilt and resumed in finally, so an
            // exception in between does not leave the bar suspended.
            _toolBar.SuspendUpdate();

            try
            {
                ConfigureMenuItems();

                var menuItem = MenuItem;
                menuItem.Enabled = true;

                _toolBar.Clear(false);

                // Order on the bar: preview first, then Today and jump-to-date, then the four time
                // scales, then the filter items, with each group after a separator.
                if (menuItem.HasKey(PAGE_PREVIEW_MENU_KEY))
                {
                    _toolBar.Add(menuItem.get_Item(PAGE_PREVIEW_MENU_KEY), false, 0);
                }

                AddToolbarItem(DATE_TODAY_MENU_KEY, menuItem, true);
                AddToolbarItem(JUMPTODATE_MENU_KEY, menuItem);
                AddToolbarItem(DAY_MENU_KEY, menuItem, true);
                AddToolbarItem(WEEK_MENU_KEY, menuItem);
                AddToolbarItem(MONTH_MENU_KEY, menuItem);
                AddToolbarItem(QUARTER_MENU_KEY, menuItem);

                _toolBar.AddSeparator();
                FilterToolbar.AddCompactModeMenuItems(_toolBar);

                // The sub-projects checkbox is added only in ProjectsAndSubprojects mode, checked
                // according to the manager's current setting.
                if (DisplayMode == DisplayMode.ProjectsAndSubprojects)
                {
                    _toolBar.AddSeparator();
                    _toolBar.Add(menuItem.Add(SHOW_SUB_PROJECTS_MENU_KEY, CheckBoxMenuItem.CheckBoxStyle.CheckBox, _ganttControlManager.ShowSubProjects, SHOW_SUB_PROJECTS_MENU_KEY, "", ""), true, 0);
                }
            }
            finally
            {
                _toolBar.ResumeUpdate();
            }
        }
        
        private void AddToolbarItem(string key, MenuItem menuItem, bool addSeparator = false)
        {
            // A missing key adds nothing, not even the separator.
            if (menuItem.HasKey(key))
            {
                if (addSeparator)
                {
                    _toolBar.AddSeparator();
                }
                _toolBar.Add(menuItem.get_Item(key), true, 0);
            }
        }
        private void FilterSelectionChanged(FilterToolbar tb)
        {
            // Without a container no event can be raised, so nothing is loaded.
            if (Container == null)
            {
                return;
            }

            var onFilterWizardEvent = new OnFilterSelectionChanged();
            Container.RaiseControlEvent(this, onFilterWizardEvent);
            // Filters are copied before LoadData so that the RefreshingData event carries the new
            // selection.
            _selectedFilters = tb.SelectedFilters;

            LoadData();
        }

        private void FilterToolbarOnOnBeforeSelectionChange(FilterToolbar tb, SimpleSQLFilter sf, ref bool cancel)
        {
            // The event starts with the bar's current cancel value, and only a handled event may
            // overwrite it.
            var onBeforeFilterSelectionChangeEvt = new OnBeforeFilterSelectionChange
            {
                Filter = sf,
                Cancel = cancel
            };
            Container.RaiseControlEvent(this, onBeforeFilterSelectionChangeEvt);

            if (onBeforeFilterSelectionChangeEvt.Handled)
            {
                cancel = onBeforeFilterSelectionChangeEvt.Cancel;
            }
        }

        private void FilterToolbarOnResize(Control sender, ref Point position, ref Size size)
        {
            // Resize notices from the filter bar are ignored before the control has first
            // appeared.
            if (NotYetVisible)
            {
                return;
            }

            if (Visible && Container != null && FilterToolbar.Visible)
            {
                OnResizeFix();
                InvalidateDisplay();
            }
        }

        private void FilterToolbarOnSelectedFilterChanged(FilterToolbar tb)
        {
            FilterSelectionChanged(tb);
            InvalidateDisplay();
        }

        private void FilterToolbarOnVisibilityChanged(FilterToolbar tb, bool visible)
        {
            // The bar's visibility is flipped from its current state, then data are reloaded and
            // the layout is recomputed because the chart's top edge moves.
            tb.Visible = !tb.Visible;
            FilterSelectionChanged(tb);
            InvalidateDisplay();
            OnResizeFix();
        }

        private void InitFilterToolbar()
        {
            FilterToolbar = (FilterToolbar)Application.Controls.CreateInstance("FilterToolbar", this);
            FilterToolbar.Resize += FilterToolbarOnResize;
            FilterToolbar.OnBeforeSelectionChange += FilterToolbarOnOnBeforeSelectionChange;
            FilterToolbar.SelectedFilterChanged += FilterToolbarOnSelectedFilterChanged;
            FilterToolbar.VisibilityChanged += FilterToolbarOnVisibilityChanged;

            // Stays set until the first OnAppear clears it.
            FilterToolbar.IgnoreRefresh = true;

            FilterToolbar.BorderStyle = ToolBarBorderStyle.Separator;
            // Starts zero wide and one standard bar high; OnResize sets the real width.
            FilterToolbar.Size = new Size(0, Application.CurrentStyle.Metrics.BarHeight);

            FilterToolbar.Visible = false;
        }
        private void InitToolBar()
        {
            _toolBar = (ToolBar)Application.Controls.CreateInstance("ToolBar", this);
            _toolBar.Resize += ToolbarOnResize;
            _toolBar.BorderStyle = ToolBarBorderStyle.Separator;
            _toolBar.Visible = true;
        }
        private void ResizeToolBar(Point position, Size size)
        {
            // Lays out both bars for the new width. It needs _toolBar, which exists from the
            // constructor until OnDispose.
            _toolBar.Position = new Point(0, 0);
            _toolBar.Size = new Size(size.Width, _toolBar.CalculateHeight(size.Width));
            if (FilterToolbar != null && FilterToolbar.Visible)
            {
                FilterToolbar.Position = new Point(0, _toolBar.Size.Height);
                FilterToolbar.Size = new Size(size.Width, FilterToolbar.CalculateHeight(size.Width));
            }
        }
        private void ToolbarOnResize(Control sender, ref Point position, ref Size size)
        {
            // A hidden toolbar takes no space, so its resizes trigger no relayout.
            if (!_toolBar.Visible)
            {
                return;
            }
            OnResizeFix();
            InvalidateDisplay();
        }

        #region Fields
        private readonly BW2Portal _portal;
        /// <summary>
        /// Null until the first filter selection; passed unchanged in each RefreshingData event.
        /// </summary>
        private List<SimpleSQLFilter> _selectedFilters;
        private GanttControlManager _ganttControlManager;
        private bool _hasUserSettingsBeenLoaded;
        private ToolBar _toolBar;

        /// <summary>
        /// Each key identifies one menu item; OnMenuItemClickInternal switches on them and the
        /// toolbar looks them up.
        /// </summary>
        private const string DATE_TODAY_MENU_KEY = "Date_Today";
        private const string JUMPTODATE_MENU_KEY = "JumpToDate";
        private const string DAY_MENU_KEY = "Day";
        private const string WEEK_MENU_KEY = "Week";
        private const string MONTH_MENU_KEY = "Month";
        private const string QUARTER_MENU_KEY = "Quarter";
        private const string PAGE_PREVIEW_MENU_KEY = "PagePreview";
        private const string SHOW_SUB_PROJECTS_MENU_KEY = "Gantt.ShowSubProjects";
        private bool _showSubProjects = true;

        #endregion

        /// <summary>
        /// Carries the requested date range, filters and sub-projects flag to the form. A handler
        /// fills Items, ResourceItems and ItemDependencies and marks the event handled; every value
        /// lives in the base indexer under its property name.
        /// </summary>
        public class RefreshingData : ControlEventArg
        {
            public RefreshingData() : base("RefreshingData") { }

            public bool ShowSubProjects
            {
                get { return Convert.ToBoolean(this["ShowSubProjects"]); }
                set { this["ShowSubProjects"] = value; }
            }

            public DateTime EndDate
            {
                get { return Convert.ToDateTime(this["EndDate"]); }
                set { this["EndDate"] = value; }
            }

            public List<SimpleSQLFilter> Filters
            {
                get { return (List<SimpleSQLFilter>)this["Filters"]; }
                set { this["Filters"] = value; }
            }

            public List<GanttItemDependency> ItemDependencies
            {
                get { return (List<GanttItemDependency>)this["ItemDependencies"]; }
                set { this["ItemDependencies"] = value; }
            }

            public List<GanttItem> Items
            {
                get { return (List<GanttItem>)this["Items"]; }
                set { this["Items"] = value; }
            }

            public List<GanttResourceItem> ResourceItems
            {
                get { return (List<GanttResourceItem>)this["ResourceItems"]; }
                set { this["ResourceItems"] = value; }
            }

            public DateTime StartDate
            {
                get { return Convert.ToDateTime(this["StartDate"]); }
                set { this["StartDate"] = value; }
            }
        }

        /// <summary>
        /// Common item identity for the open, update and remove events; TryRaiseControlEvent reads
        /// Cancel back after the form handles the event.
        /// </summary>
        public abstract class BaseItemControlEventArg : ControlEventArg
        {
            protected BaseItemControlEventArg(string eventName, Hashtable args = null) : base(eventName, args) { }
            public long? BusinessObjectId
            {
                get
                {
                    var id = this["BusinessObjectId"];
                    // A stored null stays null instead of converting to 0.
                    return id == null ? (long?)null : Convert.ToInt64(id);
                }
                set { this["BusinessObjectId"] = value; }
            }

            public bool Cancel
            {
                get { return Convert.ToBoolean(this["Cancel"]); }
                set { this["Cancel"] = value; }
            }

            public long Id
            {
                get { return Convert.ToInt64(this["Id"]); }
                set { this["Id"] = value; }
            }

            public GanttItemType ItemType
            {
                // This is a direct unboxing cast, so the stored value must be a boxed
                // GanttItemType.
                get { return (GanttItemType)this["ItemType"]; }
                set { this["ItemType"] = value; }
            }
        }

        public class OpenItem : BaseItemControlEventArg
        {
            public OpenItem() : base("OpenItem") { }
        }
        /// <summary>
        /// Carries both the old and the new start and end dates, so the form sees the full change.
        /// </summary>
        public class UpdateItem : BaseItemControlEventArg
        {
            public UpdateItem() : base("UpdateItem") { }

            public DateTime NewEndDate
            {
                get { return Convert.ToDateTime(this["NewEndDate"]); }
                set { this["NewEndDate"] = value; }
            }

            public DateTime NewStartDate
            {
                get { return Convert.ToDateTime(this["NewStartDate"]); }
                set { this["NewStartDate"] = value; }
            }

            public DateTime OldEndDate
            {
                get { return Convert.ToDateTime(this["OldEndDate"]); }
                set { this["OldEndDate"] = value; }
            }

            public DateTime OldStartDate
            {
                get { return Convert.ToDateTime(this["OldStartDate"]); }
                set { this["OldStartDate"] = value; }
            }
        }

        public class RemoveItem : BaseItemControlEventArg
        {
            public RemoveItem() : base("RemoveItem") { }
        }
        #region Filters

        /// <summary>
        /// These empty subclasses give the Gantt control its own event types, while the base types
        /// carry the data.
        /// </summary>
        public class OnFilterIDColumn : OnFilterIDColumnBase
        {

        }

        public class OnFilterKeys : OnFilterKeysBase
        {

        }

        public class OnFilterMatching : OnFilterMatchingBase
        {

        }

        public class OnFilterSelectionChanged : OnFilterSelectionChangedBase
        {

        }

        public class OnBeforeFilterSelectionChange : OnBeforeFilterSelectionChangeBase
        {

        }

        public class OnFilterWizardKey : OnFilterWizardKeyBase
        {

        }
        #endregion
    }
}
