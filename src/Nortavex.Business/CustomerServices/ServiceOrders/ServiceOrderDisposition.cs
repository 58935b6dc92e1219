/*
 * Shows support requests as appointments on a scheduling board with personnel as resources, and
 * writes drag and resize changes back to each case. OnCreate caches the portal. OnLayout builds
 * the view and wires its load and appointment callbacks, a new-request button, a refresh toolbar
 * button, a default personnel filter and application item events. RefreshData loads personnel and
 * cases in one batch, attaches calendar-based work periods to each resource, and replaces the view
 * model on the UI thread. Moving or resizing converts between booked work hours and elapsed
 * duration through those periods, and ItemUpdated reloads a single case after it is saved
 * elsewhere.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Nortavex;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.ResourceDisposition;
using Nortavex.Controls;
using Nortavex.Controls.ResourceDisposition;
using Nortavex.Controls.ResourceDisposition.ServiceOrder;
using Nortavex.Utils;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;

using static Nortavex.Business.Constants.CustomerServices.Registry;

using Control = OblaTec.BW2Browser.Forms.Control;
using Form = System.Windows.Forms.Form;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;
using ToolBar = OblaTec.BW2Browser.Controls.ToolBar;
using Task = System.Threading.Tasks.Task;

namespace Nortavex.Business.CustomerServices.ServiceOrders
{
    /// <summary>
    /// Support entity disposition
    /// </summary>
    public class ServiceOrderDisposition : BusinessSuiteBase, IFilterableBusinessItem
    {
        /// <summary>
        /// Set from Portal in OnCreate; the methods below use this field for queries, item opening
        /// and the text cache.
        /// </summary>
        public OblaTec.BW2Browser.Portal portal;
        #region SQL

        /// <summary>
        /// The placeholder takes a WHERE condition, and RefreshData may append the host filter
        /// after it with AND; the join keeps only personnel who also have a user row.
        /// </summary>
        private const string EmployeeSQLFormat = @"SELECT Personnel_ID FROM terpPersonnels JOIN tbw2Users ON Personnel_ID = User_ID WHERE {0}";

        /// <summary>
        /// This query has no WHERE clause, so each caller appends its own; CreateAppointment reads
        /// these columns by name, so this list and that method must change together.
        /// </summary>
        private const string ServiceOrderFormat = @"
SELECT 
	Case_ID,
	Case_Number,
	Case_Subject,
	Case_ScheduledStartDate,
	Case_ScheduledHours,
	Case_AssignedTo_Personnel_ID,
	Case_AssignedTo_Team_ID,
	Case_Account_ID,
    Case_AccountContact_ID,
    Case_Project_ID,
    Case_Status_Dimension_ID,
    Case_MaintenanceObject_ID,
    Case_ReportedDate
FROM terpCases";

        #endregion

        #region Properties

        /// <summary>
        /// Null until OnLayout creates it, which is why ItemUpdated and SaveLayout test it before
        /// use.
        /// </summary>
        protected IServiceOrderDispositionView View { get; private set; }
        
        /// <summary>
        /// These names are column names in ServiceOrderFormat and also the property keys that
        /// ChangeServiceOrder writes back.
        /// </summary>
        private const string PropertyNameForStart = "Case_ScheduledStartDate";
        private const string PropertyNameForDuration = "Case_ScheduledHours";
        private const string PropertyNameForEmployee = "Case_AssignedTo_Personnel_ID";
        private const string PropertyNameForStatus = "Case_Status_Dimension_ID";

        #endregion

        /// <summary>
        /// The first filterable control on the host; it supplies the skin, back colour, filter
        /// toolbar, filter SQL and the container the view is shown in.
        /// </summary>
        private AnyWindowsFilterableControl hostControl;
        /// <summary>
        /// Disabled while RefreshData runs, and clicked in code when the selected filter changes;
        /// stays null if the host has no toolbar.
        /// </summary>
        private MenuItem refreshMenuItem;

        /// <summary>
        /// FormClosing and OnClose both call SaveLayout, so this flag makes the time scale get
        /// written only once.
        /// </summary>
        private bool isLayoutSaved;

        #region Overrides

        /// <summary>
        /// Change business view
        /// </summary>
        protected override void OnLayout()
        {
            base.OnLayout();

            // No view is built while entering edit mode.
            if (EnteringEditmode)
                return;

            // First() throws if the host has no AnyWindowsFilterableControl, so the view needs
            // such a control to exist.
            ExecuteAsInteractive<IInteractive>(i =>
            {
                //Get host control
                hostControl = Host.GetControls().OfType<AnyWindowsFilterableControl>().First();

                //Create ResoruceDisposition view
                View = ContainerFactory.GetItem<IServiceOrderDispositionView>();

                //Init view
                var config = new ResourceDispositionConfig<ServiceOrderInfo>
                {
                    Skin = hostControl.Skin,
                    BackColor = hostControl.CurrentBackColor,
                    OnLoad = async interactive => await RefreshData(interactive),
                    AssignAppointment = ChangeAppointment,
                    UnassignAppointment = ChangeAppointment,
                    ResizeAppointment = ResizeAppointment,
                    OpenAppointmentAction = OpenAppointment,
                    BusinessItem = this,
                    Container = hostControl.Container,
                    AssignTimeScale = () => {
                        // Restores the scale saved by SaveLayout; a missing or unparseable setting
                        // leaves the view's current scale unchanged.
                        if (Enum.TryParse(UserSettings.GetString("TimeScale"), out TimeScaleType timeScale))
                            View.TimeScale = timeScale;
                    }
                };
                // Assign and unassign both use ChangeAppointment; an unassigned order has no
                // Resource, so ChangeServiceOrder writes a null employee.
                View.Init(config);

                // Add button for add new support request
                View.AddAction<IViewButtonAction>(Category.New, delegate (IViewButtonAction a)
                {
                    // Caption and a 32x32 image come from the support request object definition,
                    // so the button follows its configured name and picture.
                    var info = portal.ConfigurationInfo.BusinessObjectInfos[Constants.CustomerServices.Objects.SupportRequest.Guid];
                    a.Caption = info.CurrentCaption;
                    a.LargeImage = Portal.Images.GetImage(info.PictureKey, new Size(32, 32));
                    // The new item is only opened here; it reaches the board through the
                    // ItemCreated handler once it is saved.
                    a.Action = async interactive =>
                    {
                        portal.CreateItem(Constants.CustomerServices.Objects.SupportRequest.Guid).Show();
                        await Task.CompletedTask;
                    };
                });

                //Assign filter
                var toolbar = hostControl.FilterToolbar;
                // The active-personnel filter is added only when the toolbar is visible and
                // nothing is selected, so a selection the user already has is kept.
                if (toolbar != null &&
                    toolbar.Visible &&
                    toolbar.SelectedFiltersSQL().IsEmpty())
                {
                    var filter = toolbar.GetFilterFromDB(Constants.CustomerServices.Filters.ServiceOrderDispositionPersonnelIsActive.Id);
                    toolbar.AddFilterToSelection(filter);
                }

                //Show view on host control
                var control = View.Control;
                hostControl.SetControl(control);
                // Lets the time scale be saved when the window closes; OnClose removes this
                // handler again.
                control.FindForm().FormClosing += FormClosing;

                // This must run before the handler below can do anything, because that handler
                // clicks refreshMenuItem, which stays null when there is no toolbar.
                InitTooBar(hostControl.ToolBar);

                hostControl.SelectedFilterChanged += () => { refreshMenuItem?.Click(); };


                // Created and updated items go to the same handler; both subscriptions are removed
                // in OnClose.
                portal.Application.ItemUpdated += ItemUpdated;
                portal.Application.ItemCreated += ItemUpdated;

            });
        }

        #region Refresh data after object updated in the database

        /// <summary>
        /// Reloads one case after it is created or saved and refreshes only that appointment; being
        /// async void, an exception here is not returned to the raiser of the event.
        /// </summary>
        private async void ItemUpdated(long ItemID, BusinessObjectInfo boi)
        {
            // Only support request objects are shown on this board.
            if (boi.ID != Constants.CustomerServices.Objects.SupportRequest.Id)
                return;

            // A closed board or a disposed control means there is nothing to update.
            if (IsClosed ||
                View == null ||
                View.Control.Disposing ||
                View.Control.IsDisposed)
                return;

            IDictionary<long, ResourceInfo> resources = null;
            ServiceOrderInfo appointment = null;

            // The current appointment and resources are read on the UI thread; passing the
            // existing resources lets the reloaded case reuse the same ResourceInfo and its work
            // periods.
            View.Control.SafeInvoke(c =>
            {
                appointment = View?.Model?.Appointments?.FirstOrDefault(a => a.Id == ItemID);
                resources = View?.Model?.Resources?.ToDictionary(i => i.Id);
            });

            // Same conditions as RefreshData, but by Case_ID; a case that no longer matches
            // (recycled, hidden or reported too early) returns no row.
            string sql = $@"{ServiceOrderFormat} 
WHERE 
    Case_ID = {ItemID} AND
    Case_ReportedDate >= {BusinessProperty.GetTimeStamp(Constants.CustomerServices.Registry.ServiceOrderDispositionStartDate.Value, DateFormat.GeneralDate)} AND
    {ReplaceSQL(ItemWhereCondition)}";

            // The board may have closed while the query ran, so the state is checked again after
            // the await.
            var table = await portal.GetTableAsync(sql);
            if (IsClosed ||
                View == null ||
                View.Control.Disposing ||
                View.Control.IsDisposed)
                return;

            // Null when the case no longer matches the query.
            var item = table.GetTableRows().Select(row => CreateAppointment(row, resources)).FirstOrDefault();

            
            // Comparing the JSON of old and new skips a refresh when nothing visible changed,
            // including when both are null because the case is neither shown nor matching.
            string compareApp = JSONHelper.JsonSerialize(appointment);
            string compareItem = JSONHelper.JsonSerialize(item);

            if (compareApp == compareItem)
                return;


            // The item passed is null when the case has dropped out of the query.
            View.Control.SafeInvoke(c => View.RefreshItem(ItemID, item));
        }
        #endregion


        /// <summary>
        /// Onload event
        /// </summary>
        protected override void OnCreate()
        {
            base.OnCreate();
            // Cached so the rest of the class can use the field.
            portal = this.Portal;
        }
        
        /// <summary>
        /// On close event
        /// </summary>
        /// <param name="cancel">Cancel close process</param>
        protected override void OnClose(ref bool cancel)
        {
            //Check close rule
            base.OnClose(ref cancel);

            // If the base close rule cancelled closing, layout and subscriptions stay in place.
            if (cancel)
                return;

            //Save disposition layout
            SaveLayout();

            // The FormClosing handler was attached to the form of the view control, so it is
            // detached from that form here.
            var control = hostControl?.InnerControl;
            if (control != null)
            {
                Form form = control.FindForm();
                if (form != null)
                    form.FormClosing -= FormClosing;
            }


            // Without this the application events would keep calling into a closed board.
            portal.Application.ItemUpdated -= ItemUpdated;
            portal.Application.ItemCreated -= ItemUpdated;
        }

        #endregion

        #region Layout

        private void FormClosing(object sender, FormClosingEventArgs e)
        {
            // Nothing is saved once the form is disposed.
            if ((sender as Form).IsDisposed)
                return;
            //Save disposition layout
            SaveLayout();
        }

        private void SaveLayout()
        {
            // Saves at most once, and only while the view exists and its control is alive.
            if (isLayoutSaved ||
                View == null ||
                View.Control.IsDisposed)
                return;
            // The enum name is stored so that AssignTimeScale can parse it back.
            UserSettings.SetValue("TimeScale", View.TimeScale.ToString());
            UserSettings.Write();
            isLayoutSaved = true;
        }

        #endregion

        /// <summary>
        /// Opens the case for writing, sets start, hours and employee, and saves; the finally block
        /// closes the item if it is still open, for example when saving threw.
        /// </summary>
        protected virtual void ChangeServiceOrder(ServiceOrderInfo serviceOrder)
        {
            var item = portal.OpenItem(serviceOrder.Id, BusinessItem.OpenStyle.OpenForWrite);
            try
            {
                //Correct start date
                item.Properties[PropertyNameForStart].Value = serviceOrder.Start;
                //Correct duration
                item.Properties[PropertyNameForDuration].Value = Convert.ToDecimal(serviceOrder.WorkHours);
                //Assign new Employee
                item.Properties[PropertyNameForEmployee].Value = serviceOrder.Resource?.Id;

                item.SaveAndClose();
            }
            finally
            {
                // A null item counts as closed, so nothing is done for it.
                if (!(item?.IsClosed ?? true))
                    item.Close();
            }
        }

        /// <summary>
        /// ReplaceSQL expands the template placeholder; subclasses can override this to change the
        /// conditions used by both case queries.
        /// </summary>
        protected virtual string ItemWhereCondition => "[{SQLTemplate.Cases.WhereHidePrivate}] AND Case_RecycleBin = 0";



        #region Changing appointment

        /// <summary>
        /// Change appointment persistently
        /// </summary>
        /// <param name="interactive"></param>
        /// <param name="serviceOrder"></param>
        protected virtual void ChangeAppointment(IInteractive interactive, ServiceOrderInfo serviceOrder)
        {
            // A move keeps the booked WorkHours. Work periods are taken for the new resource and
            // start, the start is snapped, the duration is rebuilt from the hours, and the result
            // is saved.
            var workTimes = GetWorkTimes(serviceOrder);
            CheckStartWorkTime(serviceOrder, workTimes);
            ResetDuration(serviceOrder, workTimes);
            ChangeServiceOrder(serviceOrder);
        }

        /// <summary>
        /// Resize appointment persistently
        /// </summary>
        /// <param name="interactive"></param>
        /// <param name="serviceOrder"></param>
        protected virtual void ResizeAppointment(IInteractive interactive, ServiceOrderInfo serviceOrder)
        {
            // The end is fixed before the start is snapped so the dragged edge stays put. Example:
            // start 00:00, 10 h, period 08:00–12:00 gives start 08:00, duration 2 h, end 10:00
            // inside the period, and WorkHours 2.
            var end = serviceOrder.Start.Value + serviceOrder.Duration;

            var workTimes = GetWorkTimes(serviceOrder);

            CheckStartWorkTime(serviceOrder, workTimes);

            // If snapping moved the start to or past the fixed end, the duration becomes zero;
            // otherwise it is end minus the new start.
            serviceOrder.Duration = end <= serviceOrder.Start.Value
                    ? TimeSpan.Zero
                    : (serviceOrder.Duration = end - serviceOrder.Start.Value);

            // The end is snapped before hours are counted, so WorkHours reflects the snapped end.
            CheckDurationWorkTime(serviceOrder, workTimes);

            serviceOrder.WorkHours = GetWorkHours(serviceOrder.Start, serviceOrder.Duration, workTimes);


            ChangeServiceOrder(serviceOrder);
        }

        /// <summary>
        /// An end inside any period, bounds included, is kept; otherwise it moves back to the
        /// latest period end before it. Example: periods 08–12 and 13–17 turn an end of 12:30 into
        /// 12:00.
        /// </summary>
        private void CheckDurationWorkTime(ServiceOrderInfo serviceOrder, ICollection<TimePeriodInfo> workTimes)
        {
            if (!serviceOrder.Start.HasValue)
                return;

            //If wortTime is not defined - do nothing and finish
            if (workTimes.IsEmpty())
                return;

            var end = serviceOrder.Start.Value + serviceOrder.Duration;

            //If end is matched to any work time than work time is correct and  we will use it
            if (workTimes.Any(i => i.Start <= end && end <= i.End))
                return;

            //Try to find nearest time period end
            end = workTimes.Where(i => i.End <= end).Select(i => i.End).DefaultIfEmpty(end).Max();

            serviceOrder.Duration = end - serviceOrder.Start.Value;
        }

        /// <summary>
        /// Only a start at exactly midnight is moved, to the earliest period that starts on the
        /// same date; any other start is kept even if it lies outside work time.
        /// </summary>
        private void CheckStartWorkTime(ServiceOrderInfo serviceOrder, ICollection<TimePeriodInfo> workTimes)
        {
            if (!serviceOrder.Start.HasValue)
                return;

            //If wortTime is not defined - do nothing and finish
            if (workTimes.IsEmpty())
                return;

            var start = serviceOrder.Start.Value;

            //If start is matched to work time - do nothing and finish
            if (start.TimeOfDay != TimeSpan.Zero)
                return;

            // If the start date has no periods, the start stays at midnight.
            var workTime = workTimes.Where(i => i.Start.Date == start.Date).ToList();
            if (!workTime.Any())
                return;

            start = workTime.Min(i => i.Start);

            serviceOrder.Start = start;
        }

        /// <summary>
        /// Counts only the overlap of [start, end) with the work periods. Example: start 11:00, 3
        /// h, periods 08–12 and 13–17 give 1 h + 1 h = 2. With zero duration, no start or no
        /// periods, it returns the plain duration in hours.
        /// </summary>
        private double GetWorkHours(DateTime? start, TimeSpan duration, ICollection<TimePeriodInfo> workTimes)
        {
            double hours = duration.TotalHours;

            if (duration == TimeSpan.Zero)
                return hours;

            if (!start.HasValue)
                return hours;

            if (workTimes.IsEmpty())
                return hours;

            var workDuration = TimeSpan.Zero;
            var end = start.Value + duration;

            foreach (var workTime in workTimes.OrderBy(i => i.Start))
            {
                // Skips periods that end before the order starts, and stops at the first period
                // starting after the order ends.
                if (workTime.End <= start.Value) continue;
                if (end <= workTime.Start) break;

                // The first overlapping period may start before the order, so it is clipped to the
                // order start.
                var valideStart = start.Value > workTime.Start ? start.Value : workTime.Start;

                // An end inside this period adds a partial slot and finishes the count.
                if (end <= workTime.End)
                {
                    workDuration += (end - valideStart);
                    break;
                }

                workDuration += (workTime.End - valideStart);
            }

            return workDuration.TotalHours;
        }

        /// <summary>
        /// Init toolbar
        /// </summary>
        /// <param name="toolBar">Main control tool bar</param>
        private void InitTooBar(ToolBar toolBar)
        {
            // Without a toolbar there is no refresh button, and filter changes then do not trigger
            // a reload.
            if (toolBar == null)
                return;

            MenuItem menuItem = toolBar.MenuItem;

            //Add events for button
            refreshMenuItem = menuItem.Add("Refresh", "Refresh", "refresh", "");
            // A click runs RefreshData in an interactive context, as the view's OnLoad does.
            refreshMenuItem.OnClick += async (s, e) => await ExecuteAsInteractiveAsync<IInteractive>(RefreshData);

            var cell = toolBar.AddCell(false);
            toolBar.Add(refreshMenuItem, false, cell);
        }

        #endregion

        #region Refresh data

        /// <summary>
        /// Refresh data from database and update view 
        /// </summary>
        /// <param name="interactive">Current thread interactive control</param>
        /// <returns></returns>
        private async Task RefreshData(IInteractive interactive)
        {
            // After closing nothing is loaded.
            if (IsClosed)
                return;
            // Disabled while loading so the button cannot be clicked again; the finally block
            // re-enables it unless the board closed meanwhile.
            if (refreshMenuItem != null)
                refreshMenuItem.Enabled = false;
            try
            {
                //Select all avaiable employees.
                string employeeSQL = string.Format(EmployeeSQLFormat, ReplaceSQL("[{SQLTemplate.Personnels.WhereStandard}]"));

                var filter = hostControl.FilterSQL;
                // The filter selected on the host narrows the personnel list; filter ids match
                // through Personnel_ID (see GetIDColumn).
                if (!string.IsNullOrEmpty(filter))
                    employeeSQL += " AND " + ReplaceSQL(filter);

                // Cases are not restricted to the listed personnel; cases assigned to someone else
                // get a separate resource in CreateAppointment.
                var sql = $@"{ServiceOrderFormat} 
WHERE 
    Case_BOID = {Constants.CustomerServices.Objects.SupportRequest.Id} AND
    Case_ReportedDate >= {BusinessProperty.GetTimeStamp(Constants.CustomerServices.Registry.ServiceOrderDispositionStartDate.Value, DateFormat.GeneralDate)} AND
    {ReplaceSQL(ItemWhereCondition)}";

                // Both queries go in one call, and their results come back under the same keys.
                var tables = await portal.GetTableRowsAsync(new Dictionary<string, string>
                {
                    {"employeeSQL", employeeSQL},
                    {"itemSQL",  sql}
                });

                // ToDictionary throws if the personnel query returns the same Personnel_ID twice.
                var resources = (tables["employeeSQL"].Select(row =>
                {
                    var id = Convert.ToInt64(row["Personnel_ID"]);
                    return new ResourceInfo
                    {
                        Id = id,
                        Code = portal.Cache.GetItemTextShort(id),
                        Name = portal.Cache.GetItemTextMedium(id)
                    };
                })).ToDictionary(i => i.Id);

                // Calendars are loaded for one month either side of today.
                var startDate = DateTime.Today.AddMonths(-1);
                var endDate = DateTime.Today.AddMonths(1);
                var workTime = await Task.Run(() => EmployeeDispositionFactory.WorkTimeInstance);
                // Work periods must be attached before CreateAppointment, because ResetDuration
                // reads them through each resource.
                await LoadTimeReasons(resources.Values, workTime, startDate, endDate);

                var appointments = new List<ServiceOrderInfo>();

                foreach (var row in tables["itemSQL"])
                {
                    var appointment = CreateAppointment(row, resources);
                    appointments.Add(appointment);
                }

                var model = new ResourceDispositionModel<ResourceInfo, ServiceOrderInfo>
                {
                    Resources = resources.Values.ToList(),
                    Appointments = appointments
                };

                // The model is set on the UI thread, since this method continues after awaits.
                View.Control.SafeInvoke(c => View.Model = model);

            }
            finally
            {
                if (!IsClosed && refreshMenuItem != null)
                    refreshMenuItem.Enabled = true;
            }
        }

        /// <summary>
        /// Load time resons for all resources
        /// </summary>
        /// <param name="resources">List of resources</param>
        /// <param name="workTime">The employee work time provider</param>
        /// <param name="startDate">Start of current period</param>
        /// <param name="endDate">End of current period</param>
        /// <returns></returns>
        private Task LoadTimeReasons(IEnumerable<ResourceInfo> resources, IEmployeeWorkTime workTime, DateTime startDate, DateTime endDate)
        {
            // Fetches all calendars in one call on a worker thread; a resource without a calendar
            // still gets a provider, built from a null calendar.
            return Task.Run(() =>
            {

                var ids = resources.Select(i=>i.Id).ToList();

                var calendars =
                    workTime.GetEmployeeCalendars(ids, startDate, endDate).ToDictionary(k => k.Id);

                foreach (var resource in resources)
                {
                    calendars.TryGetValue(resource.Id, out IEmployeeCalendarInfo calendar);
                    resource.TimePeriodProvider = new ResourceTimePeriodProvider(calendar);
                }
            });
        }

        /// <summary>
        /// Create appointment
        /// </summary>
        /// <param name="row">sql response</param>
        /// <param name="resources">Resources collection</param>
        private ServiceOrderInfo CreateAppointment(ITableRow row, IDictionary<long, ResourceInfo> resources)
        {
            // Employee 0 means unassigned and gives a null resource. An employee missing from the
            // dictionary gets a new ResourceInfo without work periods, so its duration stays zero.
            long employeeId = Convert.ToInt64(row[PropertyNameForEmployee]);
            ResourceInfo resource = null;
            if (employeeId != 0)
            {
                if (resources == null ||
                    !resources.TryGetValue(employeeId, out resource))
                {
                    resource = new ResourceInfo
                    {
                        Id = employeeId,
                        Code = portal.Cache.GetItemTextShort(employeeId),
                        Name = portal.Cache.GetItemTextMedium(employeeId)
                    };
                }
            }


            // A default DateTime is treated as an unscheduled order with no start.
            var start = Convert.ToDateTime(row[PropertyNameForStart]);
            var team = Convert.ToInt64(row["Case_AssignedTo_Team_ID"]);          
            var account = Convert.ToInt64(row["Case_Account_ID"]);
            var status = Convert.ToInt64(row[PropertyNameForStatus]);
            var contact = Convert.ToInt64(row["Case_AccountContact_ID"]);
            var project = Convert.ToInt64(row["Case_Project_ID"]);
            var object_ = Convert.ToInt64(row["Case_MaintenanceObject_ID"]);

            // Stored hours are taken as absolute values, so a negative value is shown as positive
            // work time.
            var serviceOrder = new ServiceOrderInfo
            {
                Id = Convert.ToInt64(row["Case_ID"]),
                Code = row["Case_Number"].ToString(),
                Name = row["Case_Subject"].ToString(),
                Start = start == default ? (DateTime?)null : start,
                WorkHours = Math.Abs(Convert.ToDouble(row[PropertyNameForDuration])),
                Resource = resource,
                Created = Convert.ToDateTime(row["Case_ReportedDate"]),
                StatusId = status,
                IsClosed = status == Constants.CustomerServices.Dimensions.SupportRequestStatusClosed.Id,
                TeamInfo = team == 0 ? null : portal.Cache.GetItemTextMedium(team),
                AccountInfo = account == 0 ? null : portal.Cache.GetItemTextMedium(account),
                ContactInfo = contact == 0 ? null : portal.Cache.GetItemTextMedium(contact),
                ProjectInfo = project == 0 ? null : portal.Cache.GetItemTextMedium(project),
                MaintenanceObjectInfo = object_ == 0 ? null : portal.Cache.GetItemTextMedium(object_),
                ResizeAllowed = true,
                DragAndDropAllowed = true,
                DeleteAllowed = true
            };
            // The displayed duration is derived from WorkHours and the resource's work periods.
            ResetDuration(serviceOrder);

            return serviceOrder;
        }

        /// <summary>
        /// Open appointment
        /// </summary>
        /// <param name="interactive">Current thread interactive control</param>
        /// <param name="id">ServiceOrder Id</param>
        /// <returns></returns>
        private async Task OpenAppointment(IInteractive interactive, long id)
        {
            // Only opens the form; changes saved there come back through ItemUpdated.
            var item = portal.OpenItem(id);
            item.Show();
            await Task.CompletedTask;
        }

        /// <summary>
        /// Reset duration according to work time and work hours
        /// </summary>
        /// <param name="serviceOrder">Service order info</param>
        /// <param name="workTimes">Current worktime collection</param>
        private void ResetDuration(ServiceOrderInfo serviceOrder, ICollection<TimePeriodInfo> workTimes = null)
        {
            // Walks the periods, spending the work hours. Example: start 11:00, 3 h, periods 08–12
            // and 13–17 use 1 h, leaving 2 h, then end at 15:00, so the duration is 4 h. The
            // duration stays zero without hours, a start or periods.
            if (workTimes == null)
                workTimes = GetWorkTimes(serviceOrder);

            serviceOrder.Duration = TimeSpan.Zero;

            if (serviceOrder.WorkHours <= 0)
                return;

            //If wortTime is not defined - do nothing and finish
            if (!serviceOrder.Start.HasValue)
                return;

            if (workTimes.IsEmpty())
                return;

            var workTime = TimeSpan.FromHours(serviceOrder.WorkHours);

            // If the periods run out before the hours are used up, the end stays at start plus the
            // full hours, ignoring work time.
            var end = serviceOrder.Start.Value + workTime;

            foreach (var time in workTimes.OrderBy(i => i.Start))
            {
                if (time.End <= serviceOrder.Start.Value)
                    continue;

                //If timeslot started before current [Start] - set [Start] as time [Start] (time slot can contain start point)
                var start = serviceOrder.Start.Value > time.Start ? serviceOrder.Start.Value : time.Start;

                var timeslot = time.End - start;

                if (timeslot >= workTime)
                {
                    end = start + workTime;
                    break;
                }

                workTime -= timeslot;
            }

            serviceOrder.Duration = end - serviceOrder.Start.Value;
        }

        /// <summary>
        /// Get current work time according to time reasons and calendar reasons
        /// </summary>
        /// <param name="serviceOrder">Service order info</param>
        /// <returns>Work times sorted by start properti</returns>
        private ICollection<TimePeriodInfo> GetWorkTimes(ServiceOrderInfo serviceOrder)
        {
            //If start is not defined - do nothing and finish
            if (!serviceOrder.Start.HasValue)
                return new List<TimePeriodInfo>();

            // Only providers implementing IResourceWorkTimePeriodProvider supply periods; anything
            // else gives an empty list.
            var provider = serviceOrder?.Resource?.TimePeriodProvider as IResourceWorkTimePeriodProvider;

            if (provider == null)
                return new List<TimePeriodInfo>();

            // Periods are requested from midnight of the start date for two months.
            var start = serviceOrder.Start.Value.Date;
            var end = start.Date.AddMonths(2);

            return provider.GetWorkTimes(start,
                end);
        }


        #endregion

        #region IFilterableBusinessItem Members

        /// <summary>
        /// Gets the ID column.
        /// </summary>
        /// <param name="control">The control.</param>
        /// <returns></returns>
        public string GetIDColumn(Control control)
        {
            // Selected filter rows are identified by Personnel_ID, the same column the employee
            // query returns.
            return "Personnel_ID";
        }

        /// <summary>
        /// Gets the filter keys.
        /// </summary>
        /// <param name="control">The control.</param>
        /// <returns></returns>
        public string GetFilterKeys(Control control)
        {
            // The board takes its filters from this key and the Personnel_ID column.
            return "Chart:WorkloadPersonnels;Personnel_ID";
        }

        /// <summary>
        /// Gets the filter wizard configuration key.
        /// </summary>
        /// <param name="control">The control.</param>
        /// <returns></returns>
        public string GetFilterWizardConfigurationKey(Control control)
        {
            return string.Empty;
        }

        /// <summary>
        /// Determines whether the specified BusinessObject key is matching.
        /// </summary>
        /// <param name="control">The control.</param>
        /// <param name="key">The key.</param>
        /// <returns>
        ///   <c>true</c> if the specified control is matching; otherwise, <c>false</c>.
        /// </returns>
        public bool IsMatching(Control control, string key)
        {
            // Only an empty key counts as matching.
            return key.IsEmpty();
        }

        #endregion

    }
}
