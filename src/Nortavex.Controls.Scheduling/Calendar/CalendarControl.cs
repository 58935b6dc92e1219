/*
 * Hosts a scheduler inside a form control and lets the form supply, create, move and delete its
 * entries through control events. Range loads from the scheduler reach LoadItems, which asks the
 * form with RefreshingData and, if that is unhandled, with RefreshingDataAsync and then
 * RefreshingDataCompleted; the answer is merged into the items list and pushed back to the
 * scheduler. The menu, the toolbar and the context menu share one set of keys, and
 * disabledMenuKeys together with the form's OnQueryMenuItemEnabled answer decide which of them can
 * be used. Menu entries exist only after ConfigureToolbar, which runs on each appearance; before
 * that, AddMenu and SetMenuKeysEnabled skip keys they cannot find. Item changes anywhere in the
 * application reload just that item when its business object is watched.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Skin;
using OblaTec.BW2Browser.Tools;
using Nortavex.Controls.Calendar.Helpers;
using Nortavex.Controls.Extensions;
using Nortavex.Controls.Helpers;
using Control = OblaTec.BW2Browser.Forms.Control;
using ControlContainer = OblaTec.BW2Browser.Forms.ControlContainer;
using ControlEventArg = OblaTec.BW2Browser.Forms.ControlEventArg;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;
using ToolBar = OblaTec.BW2Browser.Controls.ToolBar;
using BW2Application = OblaTec.BW2Browser.Application;

namespace Nortavex.Controls.Calendar
{
    /// <summary>
    /// The calendar control of a form: a scheduler with a date navigator (SchedulerControlManager),
    /// a toolbar and a filter toolbar. The form fills it through RefreshingData (or
    /// RefreshingDataAsync with SQL requests and RefreshingDataCompleted with their tables) for
    /// the shown range; new, moved, resized and deleted items go through the form's control events
    /// and the item's own save; items saved elsewhere of the shown business objects are loaded
    /// again.
    /// </summary>
    public class CalendarControl : Control, IFilterable
    {
        /// <summary>
        /// Keys shared by the menu, the toolbar, the context menu and disabledMenuKeys, and matched
        /// in the switch of OnMenuItemClickInternal, so each must be spelled the same everywhere.
        /// </summary>
        private const string NewItemMenuKey = "NewItem";
        private const string OpenMenuKey = "Open";
        private const string DeleteMenuKey = "Delete";
        private const string PrintMenuKey = "Print";
        private const string TodayMenuKey = "Today";
        private const string JumpToDateMenuKey = "JumpToDate";
        private const string Day1MenuKey = "1day";
        private const string Days5MenuKey = "5days";
        private const string Days7MenuKey = "7days";
        private const string MonthViewMenuKey = "MonthView";
        private const string ObjectActionsMenuKey = "ObjectActions";

        private readonly Portal portal;
        private readonly SchedulerControlManager manager;
        /// <summary>
        /// Business object IDs whose item changes elsewhere reload the changed item; it is a set,
        /// so adding an ID twice has no effect.
        /// </summary>
        private readonly HashSet<long> eventsEnabledBoids = new HashSet<long>();
        /// <summary>
        /// Checked by IsMenuItemEnabled before the form is asked, so a key listed here stays off
        /// whatever the form answers.
        /// </summary>
        private readonly HashSet<string> disabledMenuKeys = new HashSet<string>();
        /// <summary>
        /// Never null, because the Items setter swaps null for an empty list; Merge reads it when
        /// only some IDs are reloaded.
        /// </summary>
        private List<Item> items = new List<Item>();
        private ToolBar toolBar;
        /// <summary>
        /// Kept so that OnDispose unsubscribes from the same application's item events.
        /// </summary>
        private BW2Application application;

        public CalendarControl(ControlContainer container)
            : base(container)
        {
            // A null container has no App or Portal to take below.
            if (container == null)
            {
                throw new ArgumentNullException(nameof(container));
            }

            portal = container.App.Portal;
            manager = new SchedulerControlManager(container, ImageHelper.CreatePrintPreviewImageList(portal));
            // Each scheduler event is routed to a private handler. Deleting is cancelled whenever
            // DeleteItem returns false, so the entry stays when no item is selected, when the form
            // cancels or when the delete fails.
            manager.LoadAppointments += (s, e) => LoadItems(e);
            manager.AppointmentSelect += (s, e) => Select(e.Item);
            manager.AppointmentDoubleClick += (s, e) => OpenOrCreate(e.Item);
            manager.UpdateAppointment += (s, e) => MoveItem(e);
            manager.AppointmentDeleting += (s, e) => e.Cancel = !DeleteItem(SelectedItem);
            // The three menu requests (appointment, blank area, ruler) all show the same menu; its
            // content depends only on whether an item with an ID is selected.
            manager.ShowAppointmentMenu += (s, e) => ShowContextMenu();
            manager.ShowDefaultMenu += (s, e) => ShowContextMenu();
            manager.ShowRulerMenu += (s, e) => ShowContextMenu();
            container.AddBox(manager.ContainerControl);

            application = container.App;
            // Creation, update and deletion all go to one handler, which reloads only the affected
            // ID.
            application.ItemCreated += OnApplicationItemChanged;
            application.ItemUpdated += OnApplicationItemChanged;
            application.ItemDelete += OnApplicationItemChanged;

            // The toolbar and the filter bar are created here, but their entries are added in
            // ConfigureToolbar when the control appears.
            InitToolBar();
            InitFilterToolbar();
        }

        /// <summary>Raised when another item (or none) is selected.</summary>
        public event SelectedItemIDChangedEventHandler SelectedItemIDChanged;

        /// <summary>
        /// newId is 0 when nothing is selected or the selected entry has ID 0.
        /// </summary>
        public delegate void SelectedItemIDChangedEventHandler(Control sender, long newId);

        /// <summary>
        /// The length of a time slot, passed straight through to the manager.
        /// </summary>
        public enum MinuteMode
        {
            Time15,
            Time30,
            Time60,
        }

        /// <summary>
        /// Days31 is the month view; LoadItems reports IsMonthView only for it.
        /// </summary>
        public enum DayMode
        {
            Day1,
            Days5,
            Days7,
            Days31,
        }

        /// <summary>The business object of items made with New.</summary>
        public string DefaultBusinessObjectGUID { get; set; }

        /// <summary>The first hour shown in the day and week views.</summary>
        public int VisibleAreaStartTime
        {
            // Whole hours only. The getter truncates, so a start of 7:30 reads as 7, and setting 7
            // shows from 7:00.
            get => (int)manager.VisibleAreaStartTime.TotalHours;
            set => manager.VisibleAreaStartTime = TimeSpan.FromHours(value);
        }

        public DateTime SelectionStartDate => manager.SelectionStartDate;

        public DateTime SelectionEndDate => manager.SelectionEndDate;

        public FilterToolbar FilterToolBar { get; private set; }

        /// <summary>False: the Today entry is not offered.</summary>
        public bool MenuItemEnabledToday
        {
            get => IsMenuKeyEnabled(TodayMenuKey);
            // Setting this to false also disables JumpToDate, while the getter reads only the
            // Today key.
            set => SetMenuKeysEnabled(value, TodayMenuKey, JumpToDateMenuKey);
        }

        /// <summary>False: the day, week and month views are not offered.</summary>
        public bool MenuItemEnabledViewMode
        {
            get => IsMenuKeyEnabled(Day1MenuKey);
            // The getter reads only the Day1 key; the setter changes all four view keys.
            set => SetMenuKeysEnabled(value, Day1MenuKey, Days5MenuKey, Days7MenuKey, MonthViewMenuKey);
        }

        /// <summary>False: the filter bar cannot be used.</summary>
        public bool MenuItemEnabledFilter
        {
            // Without a filter bar the getter reports true and the setter does nothing.
            get => FilterToolBar == null || FilterToolBar.Enabled;
            set
            {
                if (FilterToolBar != null)
                {
                    FilterToolBar.Enabled = value;
                }
            }
        }

        /// <summary>False: items cannot be deleted from the calendar.</summary>
        public bool MenuItemEnabledDelete
        {
            get => IsMenuKeyEnabled(DeleteMenuKey);
            set => SetMenuKeysEnabled(value, DeleteMenuKey);
        }

        /// <summary>False: no new items are made from the calendar.</summary>
        public bool MenuItemEnabledNew
        {
            get => IsMenuKeyEnabled(NewItemMenuKey);
            set => SetMenuKeysEnabled(value, NewItemMenuKey);
        }

        FilterToolbar IFilterable.FilterToolbar => FilterToolBar;

        public ToolBar ToolBar => toolBar;

        public Item SelectedItem { get; private set; }

        /// <summary>
        /// 0 stands for no selection, the same value that entries without an ID carry.
        /// </summary>
        public long SelectedItemID => SelectedItem?.ID ?? 0;

        /// <summary>The items shown; setting them shows them again.</summary>
        public List<Item> Items
        {
            get => items;
            set
            {
                // Assigning pushes the list to the scheduler at once; Merge ends with this
                // assignment.
                items = value ?? new List<Item>();
                manager.LoadItems(items);
            }
        }

        public MinuteMode TimeScaleMode
        {
            get => manager.TimeScaleMode;
            set => manager.TimeScaleMode = value;
        }

        public DayMode ViewMode
        {
            get => manager.ViewMode;
            set => manager.ViewMode = value;
        }

        /// <summary>Items of this business object saved elsewhere are loaded again.</summary>
        public void AddEventsEnabledBoid(long businessObjectId)
        {
            // The ID is compared in OnApplicationItemChanged with the BusinessObjectInfo ID of a
            // changed item.
            eventsEnabledBoids.Add(businessObjectId);
        }

        /// <summary>Loads the given items again (all shown items when null).</summary>
        public void LoadData(long[] ids)
        {
            manager.Refresh(ids);
        }

        /// <summary>Shows the day of the date and selects it.</summary>
        public void SelectRegion(DateTime date)
        {
            manager.SelectedDate = date;
        }

        public void ClearTimeRange()
        {
            manager.ClearTimeRange();
        }

        /// <summary>Marks a time range (work time, holiday, today) in the cells and headers.</summary>
        public void AddTimeRange(DateTime start, DateTime end, Color color, string text, CalendarTimeRange.TimesType type)
        {
            // Holiday maps to Holidays and Current to Today; every other type, WorkTime included,
            // maps to WorkTime.
            var indication = type == CalendarTimeRange.TimesType.Holiday ? CalendarIndication.Holidays
                : type == CalendarTimeRange.TimesType.Current ? CalendarIndication.Today
                : CalendarIndication.WorkTime;
            // The border takes the same colour as the background.
            var info = new CellBackgroundInfo { FromDate = start, ToDate = end, BGColor = color, BorderColor = color, Text = text };
            manager.AddTimeRange(info, null, indication);
        }

        /// <summary>Fills the ObjectActions menu for the item: the form's actions when it answers
        /// GetObjectActions, else those of the item's business object.</summary>
        public void FillActions(bool forToolbar, Item item)
        {
            // Entries with ID 0 have no actions, and in that case the menu keeps its previous
            // contents because the return comes before Clear.
            if (item == null || item.ID == 0)
            {
                return;
            }

            var menu = MenuItem.GetOrAddByKey(ObjectActionsMenuKey, ObjectActionsMenuKey);
            // Cleared on every call so that actions of a previously selected item do not remain.
            menu.Clear();
            var boInfo = portal.ConfigurationInfo.BusinessObjectInfos[item.ItemBOID];
            var e = new GetObjectActions { ItemId = item.ID };
            // A form that handles GetObjectActions takes over and the portal is not asked. With
            // SuppessActions the menu stays empty; otherwise the form's Items are used with the
            // form's own business item.
            Container.RaiseControlEvent(this, e);
            if (e.Handled)
            {
                if (!e.SuppessActions)
                {
                    // A null Items is replaced by an empty table.
                    ObjectActions.AddObjectActions(Container.BusinessItem, boInfo, item.ID, menu, e.Items ?? new Hashtable(), new ObjectActions.ObjectActionsRequestContext(false, false, false), this);
                }

                return;
            }

            BusinessItem bi = null;
            try
            {
                // The item is opened read-only only to read its actions. The finally closes it
                // even when adding the actions throws, and a failed open leaves bi null so nothing
                // is closed.
                bi = portal.OpenItem(item.ID, item.ItemBOID, BusinessItem.OpenStyle.OpenReadOnly);
                ObjectActions.AddObjectActions(bi, boInfo, item.ID, menu, new Hashtable(), new ObjectActions.ObjectActionsRequestContext(false, false, false), this);
            }
            finally
            {
                bi?.Close();
            }
        }

        /// <summary>
        /// This and the three filter queries below ask the form and return null when it does not
        /// handle the event.
        /// </summary>
        public string FilterKeys()
        {
            var e = new OnFilterKeys();
            Container.RaiseControlEvent(this, e);
            return e.Handled ? e.FilterKeys : null;
        }

        public string FilterWizardConfigurationKey()
        {
            var e = new OnFilterWizardKey();
            Container.RaiseControlEvent(this, e);
            return e.Handled ? e.FilterWizardKey : null;
        }

        public string IDColumn()
        {
            var e = new OnFilterIDColumn();
            Container.RaiseControlEvent(this, e);
            return e.Handled ? e.FilterIDColumn : null;
        }

        public bool IsMatching(string key)
        {
            var e = new OnFilterMatching { Key = key };
            Container.RaiseControlEvent(this, e);
            // Without a handler, only an empty or null key counts as matching.
            return e.Handled ? e.IsFilterMatching : string.IsNullOrEmpty(key);
        }

        /// <summary>
        /// Refresh requests reload the whole range.
        /// </summary>
        public override void OnRefreshData()
        {
            LoadData(null);
        }

        protected override void OnAppear(bool firstTime)
        {
            base.OnAppear(firstTime);
            // The menu and toolbar are rebuilt on every appearance. The filter bar then stops
            // ignoring refreshes (it was set to ignore them in InitFilterToolbar), and the shown
            // range is loaded.
            ConfigureToolbar();
            FilterToolBar.IgnoreRefresh = false;
            LoadData(null);
        }

        protected override void OnEnterEditmode()
        {
            // Edit mode makes the calendar read-only, and leaving edit mode makes items movable
            // again.
            manager.IsReadOnly = true;
            base.OnEnterEditmode();
        }

        protected override void OnLeaveEditmode()
        {
            manager.IsReadOnly = false;
            base.OnLeaveEditmode();
        }

        protected override void OnResize(ref Point position, ref Size size)
        {
            // Visible bars are stacked from the top, each as high as it needs at the given width,
            // and the scheduler gets the rest. Example: with width 800, a 30-pixel toolbar and a
            // hidden filter bar, the scheduler starts 30 below position and is 30 shorter.
            // Math.Max keeps its height at 0 when the bars are taller than the control.
            var top = 0;
            foreach (var bar in new ToolBar[] { toolBar, FilterToolBar })
            {
                if (bar != null && bar.Visible)
                {
                    bar.Position = new Point(0, top);
                    bar.Size = new Size(size.Width, bar.CalculateHeight(size.Width));
                    top += bar.Size.Height;
                }
            }

            manager.Resize(new Point(position.X, position.Y + top), new Size(size.Width, Math.Max(0, size.Height - top)));
        }

        protected override void OnMenuItemClickInternal(MenuItem sender, MouseButtons button)
        {
            // Base handling runs first for every click; keys not listed here are left to it.
            base.OnMenuItemClickInternal(sender, button);
            switch (sender.Key)
            {
                case NewItemMenuKey:
                    // New passes no item, so OpenOrCreate goes to creation and checks the New key
                    // and DefaultBusinessObjectGUID itself.
                    OpenOrCreate(null);
                    break;
                case OpenMenuKey:
                    OpenOrCreate(SelectedItem);
                    break;
                case DeleteMenuKey:
                    // The result is ignored here. Open and Delete act on whatever SelectedItem is,
                    // and DeleteItem returns early when it is null.
                    DeleteItem(SelectedItem);
                    break;
                case PrintMenuKey:
                    manager.ShowPrintPreview();
                    break;
                case TodayMenuKey:
                    SelectRegion(DateTime.Today);
                    break;
                case JumpToDateMenuKey:
                    // A result that is not after DateTime.MinValue is ignored; otherwise the time
                    // of day is dropped before selecting.
                    var date = BW2Application.InputDate(Container.BusinessItem, "Date", DateTime.Today, DateTime.MinValue, DateTime.MaxValue, "Date", "msgbox2", null);
                    if (date > DateTime.MinValue)
                    {
                        SelectRegion(date.Date);
                    }

                    break;
                case Day1MenuKey:
                    ViewMode = DayMode.Day1;
                    break;
                case Days5MenuKey:
                    ViewMode = DayMode.Days5;
                    break;
                case Days7MenuKey:
                    ViewMode = DayMode.Days7;
                    break;
                case MonthViewMenuKey:
                    ViewMode = DayMode.Days31;
                    break;
            }
        }

        protected override void OnDispose()
        {
            // Removing the handlers stops later item changes from calling LoadData on the manager
            // that is disposed below.
            application.ItemCreated -= OnApplicationItemChanged;
            application.ItemUpdated -= OnApplicationItemChanged;
            application.ItemDelete -= OnApplicationItemChanged;
            toolBar?.Dispose();
            FilterToolBar?.Dispose();
            manager.Dispose();
            base.OnDispose();
        }

        /// <summary>Asks the form for the items of the shown range and shows them.</summary>
        private void LoadItems(LoadAppointmentsEventAgrs e)
        {
            // The control's own IgnoreRefresh (not the filter bar's) and a missing container both
            // stop any load.
            if (IgnoreRefresh || Container == null)
            {
                return;
            }

            // Filters come from the bar only while it is visible; a hidden bar sends an empty
            // restriction.
            var filters = FilterToolBar != null && FilterToolBar.Visible ? FilterToolBar.SelectedFiltersSQL() : string.Empty;
            var refreshing = new RefreshingData();
            refreshing.Fill(e, filters, ViewMode == DayMode.Days31);
            Container.RaiseControlEvent(this, refreshing);
            // A handled synchronous answer wins; the asynchronous pair is asked only when
            // RefreshingData is left unhandled.
            if (refreshing.Handled)
            {
                Merge(e.Ids, refreshing.Items);
                return;
            }

            var asyncRefreshing = new RefreshingDataAsync();
            asyncRefreshing.Fill(e, filters, ViewMode == DayMode.Days31);
            Container.RaiseControlEvent(this, asyncRefreshing);
            // With no handler, or with no requests, the shown items are left unchanged.
            if (!asyncRefreshing.Handled || asyncRefreshing.Requests == null || asyncRefreshing.Requests.Count == 0)
            {
                return;
            }

            var completed = new RefreshingDataCompleted();
            completed.Fill(e, filters, ViewMode == DayMode.Days31);
            // Each named request is run here, one after another, through GetTableNoCacheUpdate.
            // Its table is stored under the same name for the form to read with Tables.
            foreach (var request in asyncRefreshing.Requests)
            {
                completed.SetTable(request.Key, portal.GetTableNoCacheUpdate(request.Value));
            }

            Container.RaiseControlEvent(this, completed);
            // An unhandled completion leaves the shown items as they were.
            if (completed.Handled)
            {
                Merge(e.Ids, completed.Items);
            }
        }

        /// <summary>Shows the loaded items; with ids, only those items are replaced.</summary>
        private void Merge(long[] ids, ArrayList loaded)
        {
            // Entries of the answer that are not Item are dropped, and null becomes an empty list.
            var result = loaded?.OfType<Item>().ToList() ?? new List<Item>();
            if (ids != null && ids.Length > 0)
            {
                // Partial reload: items with a listed ID are replaced by the loaded ones, which
                // are appended at the end. Example: shown 1, 2, 3 with ids {2} and loaded {2'}
                // gives 1, 3, 2'. If item 2 was deleted and nothing is loaded, the result is 1, 3.
                // Without ids, the loaded list replaces everything.
                result = items.Where(i => !ids.Contains(i.ID)).Concat(result).ToList();
            }

            // Styles without a skin take the control's Skin; items whose Style is null are left as
            // they are.
            foreach (var item in result.Where(i => i.Style != null && i.Style.skin == null))
            {
                item.Style.skin = Skin;
            }

            Items = result;
        }

        private void Select(Item item)
        {
            // The event fires only when the ID changes. Choosing another entry with the same ID,
            // or going from no selection to an entry with ID 0, raises nothing.
            var oldId = SelectedItemID;
            SelectedItem = item;
            if (SelectedItemID != oldId)
            {
                SelectedItemIDChanged?.Invoke(this, SelectedItemID);
            }
        }

        /// <summary>Opens the item, or (with none) makes a new item of the default business object
        /// for the selected time, which the form fills through BusinessItemCreated.</summary>
        private void OpenOrCreate(Item item)
        {
            // Items with an ID are opened for writing and shown; nothing is closed here.
            if (item != null && item.ID != 0)
            {
                portal.OpenItem(item.ID, item.ItemBOID, BusinessItem.OpenStyle.OpenForWrite).Show();
                return;
            }

            // Creation needs a default business object and an enabled New key, and that check also
            // lets the form refuse through OnQueryMenuItemEnabled.
            if (string.IsNullOrEmpty(DefaultBusinessObjectGUID) || !IsMenuItemEnabled(NewItemMenuKey))
            {
                return;
            }

            // The form receives the new item with the selection's times. The item counts as
            // all-day when both ends lie on midnight (00:00 to 00:00 of the next day), but not for
            // 09:00 to 10:00. The item is shown whatever the form did with the event.
            var created = new BusinessItemCreated
            {
                BItem = portal.CreateItem(DefaultBusinessObjectGUID),
                StartDate = SelectionStartDate,
                EndDate = SelectionEndDate,
                IsAllDay = SelectionStartDate.TimeOfDay == TimeSpan.Zero && SelectionEndDate.TimeOfDay == TimeSpan.Zero,
            };
            Container.RaiseControlEvent(this, created);
            created.BItem.Show();
        }

        /// <summary>Moves or resizes the item if the form allows it, saving it with its new time.</summary>
        private void MoveItem(MoveOrResizeAppointmentEventAgrs e)
        {
            // Both kinds of change start allowed; the form clears the one it refuses.
            var move = new OnMoveCalendarItem { ItemID = e.Item.ID, IsAllowMove = true, IsAllowResize = true };
            Container.RaiseControlEvent(this, move);
            // Treated as a resize when one edge stays where it was. Example: 09:00–10:00 dragged
            // to 09:00–11:00 is a resize, while 10:00–11:00 is a move.
            var resized = e.NewStartDate == e.Item.StartDateTime || e.NewEndDate == e.Item.EndDateTime;
            if (!(resized ? move.IsAllowResize : move.IsAllowMove))
            {
                // Refused without opening the item.
                e.Allow = false;
                return;
            }

            BusinessItem bi = null;
            try
            {
                bi = portal.OpenItem(e.Item.ID, e.Item.ItemBOID, BusinessItem.OpenStyle.OpenForWrite);
                var updated = new BusinessItemUpdated { BItem = bi, StartDate = e.NewStartDate, EndDate = e.NewEndDate, IsAllDay = e.IsAllDay };
                Container.RaiseControlEvent(this, updated);
                // The change is accepted only if the form handled BusinessItemUpdated and the save
                // returned true; an unhandled event rejects it without saving.
                e.Allow = updated.Handled && updated.BItem.Save();
            }
            finally
            {
                // Closed whether the save succeeded, failed or threw.
                bi?.Close();
            }
        }

        /// <summary>Deletes the item after the form agrees; true when it was deleted.</summary>
        private bool DeleteItem(Item item)
        {
            if (item == null || item.ID == 0)
            {
                return false;
            }

            // The form is asked first; Cancel keeps the item and nothing is opened.
            var deleted = new BusinessItemDeleted { ItemID = item.ID };
            Container.RaiseControlEvent(this, deleted);
            if (deleted.Cancel)
            {
                return false;
            }

            // Opened outside the try, so a failed open leaves nothing to close.
            var bi = portal.OpenItem(item.ID, item.ItemBOID, BusinessItem.OpenStyle.OpenForWrite);
            try
            {
                return bi.Delete();
            }
            finally
            {
                bi.Close();
            }
        }

        /// <summary>Shows the menu the form gives in OnShowContextMenu, else the control's own.</summary>
        private void ShowContextMenu()
        {
            // HasSelectedItem uses the same test as below, so the form knows which entries were
            // put in.
            var e = new OnShowContextMenu { ContextMenu = new MenuBar(), HasSelectedItem = SelectedItem != null && SelectedItem.ID != 0 };
            // Fills ObjectActions before it is added, so the context menu shows the selected
            // item's actions.
            FillActions(false, SelectedItem);
            if (SelectedItem != null && SelectedItem.ID != 0)
            {
                AddMenu(e.ContextMenu, OpenMenuKey);
                AddMenu(e.ContextMenu, DeleteMenuKey);
                AddMenu(e.ContextMenu, ObjectActionsMenuKey);
            }
            else
            {
                AddMenu(e.ContextMenu, NewItemMenuKey);
            }

            // The form may change the menu, and it is shown whether or not the event was handled.
            Container.RaiseControlEvent(this, e);
            e.ContextMenu.ShowPopUp();
        }

        private void AddMenu(MenuBar target, string key)
        {
            // Entries exist only after ConfigureToolbar; a missing or disabled key is skipped.
            if (MenuItem.HasKey(key) && IsMenuItemEnabled(key))
            {
                target.Add(MenuItem.get_Item(key));
            }
        }

        /// <summary>Asks the form whether a menu item may be used (it may be, unless the form says no).</summary>
        private bool IsMenuItemEnabled(string key)
        {
            // A key disabled through the properties is off without asking the form.
            if (disabledMenuKeys.Contains(key))
            {
                return false;
            }

            var e = new OnQueryMenuItemEnabled { Key = key, IsEnabled = true };
            Container.RaiseControlEvent(this, e);
            // An unhandled query leaves the entry enabled.
            return !e.Handled || e.IsEnabled;
        }

        /// <summary>
        /// Reads only the local set, unlike IsMenuItemEnabled, so the property getters never raise
        /// form events.
        /// </summary>
        private bool IsMenuKeyEnabled(string key) => !disabledMenuKeys.Contains(key);

        /// <summary>
        /// Records the state, then applies it to the entries that exist at the time of the call.
        /// </summary>
        private void SetMenuKeysEnabled(bool enabled, params string[] keys)
        {
            foreach (var key in keys)
            {
                if (enabled)
                {
                    disabledMenuKeys.Remove(key);
                }
                else
                {
                    disabledMenuKeys.Add(key);
                }

                if (MenuItem.HasKey(key))
                {
                    MenuItem.get_Item(key).Enabled = enabled;
                }
            }
        }

        private void OnApplicationItemChanged(long itemId, BusinessObjectInfo boi)
        {
            // Computed on every item change, and 0 when no default business object is set. A
            // change is picked up only while the control is visible and its business object is
            // either that value or one added by AddEventsEnabledBoid.
            var defaultId = string.IsNullOrEmpty(DefaultBusinessObjectGUID) ? 0 : portal.GetItemIDbyGUID(DefaultBusinessObjectGUID);
            if (Visible && boi != null && (boi.ID == defaultId || eventsEnabledBoids.Contains(boi.ID)))
            {
                LoadData(new[] { itemId });
            }
        }

        private void InitToolBar()
        {
            // Created through the application's control factory with this control as owner, then
            // cast.
            toolBar = (ToolBar)Application.Controls.CreateInstance("ToolBar", this);
            toolBar.BorderStyle = ToolBarBorderStyle.Separator;
            toolBar.Visible = true;
        }

        private void InitFilterToolbar()
        {
            FilterToolBar = (FilterToolbar)Application.Controls.CreateInstance("FilterToolbar", this);
            FilterToolBar.OnBeforeSelectionChange += FilterToolBarOnBeforeSelectionChange;
            // A selection change tells the form first and then reloads the whole range.
            FilterToolBar.SelectedFilterChanged += tb =>
            {
                Container.RaiseControlEvent(this, new OnFilterSelectionChanged());
                LoadData(null);
            };
            // The bar ignores refreshes until the first OnAppear, stays hidden, and is sized to
            // one bar height of the current style.
            FilterToolBar.IgnoreRefresh = true;
            FilterToolBar.BorderStyle = ToolBarBorderStyle.Separator;
            FilterToolBar.Size = new Size(0, Application.CurrentStyle.Metrics.BarHeight);
            FilterToolBar.Visible = false;
        }

        private void FilterToolBarOnBeforeSelectionChange(FilterToolbar tb, SimpleSQLFilter sf, ref bool cancel)
        {
            // The form starts from the current cancel value, which is written back only when the
            // form handled the event.
            var e = new OnBeforeFilterSelectionChange { Filter = sf, Cancel = cancel };
            Container.RaiseControlEvent(this, e);
            if (e.Handled)
            {
                cancel = e.Cancel;
            }
        }

        private void ConfigureToolbar()
        {
            // All entries are removed and added again, which is why this runs safely on every
            // appearance.
            var menu = MenuItem;
            menu.Clear();
            menu.Add(NewItemMenuKey, "New", "new", "");
            menu.Add(OpenMenuKey, "Open", "open", "");
            menu.Add(DeleteMenuKey, "Delete", "delete", "");
            menu.Add(PrintMenuKey, "Print", "PrintPreview", "");
            menu.Add(TodayMenuKey, "Today", "ClbAppointmentsToday", "");
            menu.Add(JumpToDateMenuKey, JumpToDateMenuKey, "ClbAppointmentSelectDay", JumpToDateMenuKey);
            menu.Add(Day1MenuKey, Day1MenuKey, "calendar_day", "");
            menu.Add(Days5MenuKey, Days5MenuKey, "calendar_workweek", "");
            menu.Add(Days7MenuKey, Days7MenuKey, "calendar_week", "");
            menu.Add(MonthViewMenuKey, MonthViewMenuKey, "calendar_month", "");
            // SuspendUpdate and ResumeUpdate bracket the rebuild, and the finally resumes even
            // when adding fails.
            toolBar.SuspendUpdate();
            try
            {
                toolBar.Clear(false);
                // The toolbar shows every entry except Open, which appears only in the context
                // menu; the filter bar's compact-mode entries follow a separator.
                foreach (var key in new[] { NewItemMenuKey, DeleteMenuKey, PrintMenuKey, TodayMenuKey, JumpToDateMenuKey, Day1MenuKey, Days5MenuKey, Days7MenuKey, MonthViewMenuKey })
                {
                    toolBar.Add(menu.get_Item(key), true, 0);
                }

                toolBar.AddSeparator();
                FilterToolBar.AddCompactModeMenuItems(toolBar);
            }
            finally
            {
                toolBar.ResumeUpdate();
            }
        }

        /// <summary>An entry of the calendar: its time (work time; preparation and follow-up
        /// minutes lie outside it), texts, look and the item it stands for.</summary>
        public class Item
        {
            /// <summary>
            /// 0 marks an entry without an item; opening, deleting, actions and the context menu
            /// all treat it as no item.
            /// </summary>
            public long ID { get; set; }

            public string GUID { get; set; }

            /// <summary>
            /// The business object of the item, used together with ID to open it through the
            /// portal.
            /// </summary>
            public long ItemBOID { get; set; }

            public DateTime StartDateTime { get; set; }

            public DateTime EndDateTime { get; set; }

            public int Preparation { get; set; }

            public int Postprocessing { get; set; }

            /// <summary>The kind of preparation, shown with its minutes in the tooltip.</summary>
            public string PreparationText { get; set; }

            /// <summary>The kind of follow-up, shown with its minutes in the tooltip.</summary>
            public string PostprocessingText { get; set; }

            public bool IsAllDay { get; set; }

            public string Text { get; set; }

            public string Subject { get; set; }

            public string PrefixText { get; set; }

            public string PostfixText { get; set; }

            /// <summary>
            /// Starts with a default style, which Merge gives the control's skin.
            /// </summary>
            public StyleInfo Style { get; set; } = new StyleInfo();
        }

        /// <summary>The look of an item: colours and the images named in Icons (separated by ';').</summary>
        public class StyleInfo
        {
            public Color BackGroundColor;
            /// <summary>
            /// The defaults are a black border and text and a white border fill; BackGroundColor
            /// defaults to the empty Color.
            /// </summary>
            public Color BorderColor = Color.Black;
            public Color BorderFillColor = Color.White;
            public string Icons = string.Empty;
            public Color TextColor = Color.Black;
            /// <summary>
            /// Merge sets this to the control's skin when it is left null.
            /// </summary>
            public ISkin skin;
        }

        /// <summary>A marked time range of the cells.</summary>
        public class CellBackgroundInfo
        {
            public DateTime FromDate { get; set; }

            public DateTime ToDate { get; set; }

            public Color BGColor { get; set; }

            public Color BorderColor { get; set; }

            public string Text { get; set; }
        }

        public abstract class RefreshingDataBase : ControlEventArg
        {
            protected RefreshingDataBase(string name)
                : base(name)
            {
            }

            public DateTime StartDate { get; set; }

            public DateTime EndDate { get; set; }

            public DateTime VisibleAreaStartDate { get; set; }

            public DateTime VisibleAreaEndDate { get; set; }

            /// <summary>The SQL restriction of the selected filters.</summary>
            public string Filters { get; set; }

            /// <summary>The items to load again (null: all of the range).</summary>
            public long[] Ids { get; set; }

            public bool IsMonthView { get; set; }

            /// <summary>The items the form answers with.</summary>
            public ArrayList Items { get; set; }

            /// <summary>
            /// Copies the range, IDs and filters of the request. All three event types use it, so
            /// the form sees the same values at each step.
            /// </summary>
            internal void Fill(LoadAppointmentsEventAgrs e, string filters, bool isMonthView)
            {
                StartDate = e.StartDate;
                EndDate = e.EndDate;
                VisibleAreaStartDate = e.VisibleAreaStartDate;
                VisibleAreaEndDate = e.VisibleAreaEndDate;
                Ids = e.Ids;
                Filters = filters;
                IsMonthView = isMonthView;
            }
        }

        public class RefreshingData : RefreshingDataBase
        {
            public RefreshingData()
                : base("RefreshingData")
            {
            }
        }

        /// <summary>The form answers with named SQL requests, which the control runs.</summary>
        public class RefreshingDataAsync : RefreshingDataBase
        {
            public RefreshingDataAsync()
                : base("RefreshingDataAsync")
            {
            }

            public Dictionary<string, string> Requests { get; set; }
        }

        /// <summary>The tables of the requests, by name, for the form to make the items of.</summary>
        public class RefreshingDataCompleted : RefreshingDataBase
        {
            private readonly Dictionary<string, Table> tables = new Dictionary<string, Table>();

            public RefreshingDataCompleted()
                : base("RefreshingDataCompleted")
            {
            }

            public Table Tables(string name)
            {
                // Null for a name that was not among the requests.
                return tables.TryGetValue(name, out var table) ? table : null;
            }

            internal void SetTable(string name, Table table)
            {
                // A repeated name replaces the earlier table.
                tables[name] = table;
            }
        }

        public class GetObjectActions : Nortavex.Controls.GetObjectActions
        {
        }

        public abstract class BusinessItemEventArg : ControlEventArg
        {
            protected BusinessItemEventArg(string name)
                : base(name)
            {
            }

            public BusinessItem BItem { get; set; }

            public DateTime StartDate { get; set; }

            public DateTime EndDate { get; set; }

            public bool IsAllDay { get; set; }
        }

        /// <summary>A new item, to be given the selected time.</summary>
        public class BusinessItemCreated : BusinessItemEventArg
        {
            public BusinessItemCreated()
                : base("BusinessItemCreated")
            {
            }
        }

        /// <summary>An item moved or resized, to be given its new time before it is saved.</summary>
        public class BusinessItemUpdated : BusinessItemEventArg
        {
            public BusinessItemUpdated()
                : base("BusinessItemUpdated")
            {
            }
        }

        /// <summary>An item about to be deleted; Cancel keeps it.</summary>
        public class BusinessItemDeleted : ControlEventArg
        {
            public BusinessItemDeleted()
                : base("BusinessItemDeleted")
            {
            }

            public long ItemID { get; set; }

            public bool Cancel { get; set; }
        }

        /// <summary>Whether the item may be moved or resized.</summary>
        public class OnMoveCalendarItem : ControlEventArg
        {
            public OnMoveCalendarItem()
                : base("OnMoveCalendarItem")
            {
            }

            public long ItemID { get; set; }

            /// <summary>
            /// Both flags start true in MoveItem, and the form clears the one it refuses.
            /// </summary>
            public bool IsAllowMove { get; set; }

            public bool IsAllowResize { get; set; }
        }

        public class OnQueryMenuItemEnabled : ControlEventArg
        {
            public OnQueryMenuItemEnabled()
                : base("OnQueryMenuItemEnabled")
            {
            }

            public string Key { get; set; }

            /// <summary>
            /// Starts true in IsMenuItemEnabled and is read only when the form handles the event.
            /// </summary>
            public bool IsEnabled { get; set; }
        }

        /// <summary>The menu about to be shown, which the form may change.</summary>
        public class OnShowContextMenu : ControlEventArg
        {
            public OnShowContextMenu()
                : base("OnShowContextMenu")
            {
            }

            public MenuBar ContextMenu { get; set; }

            /// <summary>An item is selected (the menu offers its actions, not New).</summary>
            public bool HasSelectedItem { get; set; }
        }

        /// <summary>The filter bar's selection changed; the form may adjust it before the data is loaded again.</summary>
        public class OnFilterSelectionChanged : OnFilterSelectionChangedBase
        {
        }

        /// <summary>A filter is about to leave the selection; a form that handles it may cancel that.</summary>
        public class OnBeforeFilterSelectionChange : OnBeforeFilterSelectionChangeBase
        {
        }

        public class OnFilterIDColumn : OnFilterIDColumnBase
        {
        }

        public class OnFilterKeys : OnFilterKeysBase
        {
        }

        public class OnFilterMatching : OnFilterMatchingBase
        {
        }

        public class OnFilterWizardKey : OnFilterWizardKeyBase
        {
        }
    }

    /// <summary>The kinds of time range a calendar marks.</summary>
    public class CalendarTimeRange
    {
        /// <summary>
        /// Chooses the indication in AddTimeRange: Holiday and Current get their own, and WorkTime
        /// gets the default.
        /// </summary>
        public enum TimesType
        {
            WorkTime,
            Holiday,
            Current,
        }
    }
}
