/*
 * Shows rental objects as calendar resources, with their rental notes as appointments, inside a
 * filterable host control that has a toolbar for refreshing and full-text search. OnLayout
 * resolves the loader and builds a view configuration whose callbacks handle loading, moving,
 * resizing and opening appointments. It then subscribes to filter changes and to application item
 * events. A SQL filter combines the active flag, the search text and the host filter, and the
 * loader turns it into the view's model; a single changed item is reloaded and pushed only if its
 * serialized form differs. The time scale is read from user settings when the view loads and
 * written at most once on closing.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Sales.Rental;
using Nortavex.Controls;
using Nortavex.Controls.ResourceDisposition;
using Nortavex.Controls.ResourceDisposition.RentalObject;
using Nortavex.ObjectModel;
using Nortavex.Utils;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Nortavex.Business.CustomerServices.Rental
{
    /// <summary>
    /// Calendar of the rental objects and their rental notes
    /// </summary>
    public class RentalObjectDisposition : BusinessSuiteBase, IFilterableBusinessItem
    {
        /// <summary>
        /// Key under which the search input is added to the toolbar and later looked up in
        /// GetFullTextQuery.
        /// </summary>
        const string SearchTextControlName = "SearchText";
        AnyWindowsFilterableControl hostControl;
        OblaTec.BW2Browser.Tools.MenuItem refreshMenuItem = null;
        OblaTec.BW2Browser.Tools.MenuItem searchTextControl = null;
        /// <summary>
        /// Lets SaveLayout run only once, although both FormClosing and OnClose call it.
        /// </summary>
        bool isLayoutSaved = false;

        protected IRentalObjectDispositionView View { get; private set; }

        /// <summary>
        /// Resolved in OnLayout before the edit-mode check, so it is set even when no view is
        /// built.
        /// </summary>
        IRentalObjectDispositionLoader loader;

        protected override void OnLayout()
        {
            base.OnLayout();
            loader = ContainerFactory.GetItem<IRentalObjectDispositionLoader>();

            // In edit mode no view, toolbar or event subscription is created, so View stays null;
            // SaveLayout and ItemUpdated check for this.
            if (EnteringEditmode)
            {
                return;
            }
            ExecuteAsInteractive<IInteractive>(
              i =>
              {
                  // First throws if the host holds no AnyWindowsFilterableControl.
                  hostControl = Host.GetControls().OfType<AnyWindowsFilterableControl>().First();

                  View = ContainerFactory.GetItem<IRentalObjectDispositionView>();
                  // Assigning and resizing both go to ResizeAppointment, which only rewrites
                  // times; resource changes are prohibited and unassigned appointments are hidden.
                  var config = new ResourceDispositionConfig<RentalObjectUsageInfo>
                  {
                      Skin = hostControl.Skin,
                      BackColor = hostControl.CurrentBackColor,

                      OnLoad = async interactive =>
                      {
                          await RefreshData(interactive);
                      },

                      AssignTimeScale = () =>
                      {
                          //view settings
                          if (Enum.TryParse(UserSettings.GetString("TimeScale"), out TimeScaleType timeScale))
                              View.TimeScale = timeScale;
                      },
                      AssignAppointment = (interactive, note) => ResizeAppointment(interactive, note),
                      UnassignAppointment = null, //unassign from resource case
                      ResizeAppointment = (interactive, note) => ResizeAppointment(interactive, note),
                      OpenAppointmentAction = (interactive, id) => OpenAppointment(interactive, id),

                      HideUnassignedAppointments = true,
                      ProhibitResourceChange = true,
                      RotateResourceHeaderCaption = false,
                      BusinessItem = this,
                      Container = hostControl.Container,
                  };

                  View.Init(config);
                  View.AddAction<IViewCalendarAction>(Category.New, CreateAppointment);

                  var control = View.Control;
                  hostControl.SetControl(control);
                  // Hooking the form lets the layout be saved when the whole window closes, not
                  // only when this item closes.
                  control.FindForm().FormClosing += FormClosing;

                  InitTooBar(hostControl.ToolBar);

                  // Filter changes reuse the refresh item's click so they take the same
                  // RefreshData path; if the toolbar was null, refreshMenuItem is null and nothing
                  // happens.
                  hostControl.SelectedFilterChanged += () => { refreshMenuItem?.Click(); };
                  // Created and updated items share one handler, which reloads just that item.
                  Portal.Application.ItemUpdated += ItemUpdated;
                  Portal.Application.ItemCreated += ItemUpdated;
              });

        }

        /// <summary>
        /// Runs the loader's applicability check first, then reads the current appointment and the
        /// resource map on the UI thread, loads the fresh item asynchronously and redraws it only
        /// if something changed. For a newly created item no appointment has that id yet, so
        /// resourceUsage stays null.
        /// </summary>
        private async void ItemUpdated(long ItemID, BusinessObjectInfo boi)
        {
            if (!loader.IsItemUpdateApplicable(new ItemUniqueId(ItemID, boi.ID)))
                return;
            if (IsClosed || View == null || View.Control.Disposing || View.Control.IsDisposed)
                return;

            RentalObjectUsageInfo resourceUsage = null;
            Dictionary<long, ResourceInfo> resources = null;
            View.Control.SafeInvoke(c =>
            {
                resourceUsage = View?.Model?.Appointments?.FirstOrDefault(a => a.Id == ItemID);
                resources = View?.Model?.Resources?.ToDictionary(i => i.Id);
            });

            var item = await loader.LoadModelItemAsync(ItemID, boi.ID, resources);
            // Checked again after the await because the window may have closed while the item was
            // loading.
            if (IsClosed || View == null || View.Control.Disposing || View.Control.IsDisposed)
                return;

            // Comparing JSON snapshots skips a redraw when the reloaded item equals the displayed
            // one.
            var currentState = resourceUsage.JsonSerialize();
            var updatedState = item.JsonSerialize();
            if (currentState == updatedState)
                return;

            View.Control.SafeInvoke(c => { View.RefreshItem(ItemID, item); });
        }

        private void FormClosing(object sender, FormClosingEventArgs e)
        {
            // A disposed form has no view state left to save.
            if ((sender as Form).IsDisposed)
                return;
            SaveLayout();
        }

        protected override void OnClose(ref bool cancel)
        {
            base.OnClose(ref cancel);
            if (cancel)
                return;

            SaveLayout();
            // Unhooks the handler added in OnLayout so a closed item is not called again by its
            // form.
            hostControl?.InnerControl?.FindForm()?.Apply(f => f.FormClosing -= this.FormClosing);
            Application.ItemUpdated -= ItemUpdated;
            Application.ItemCreated -= ItemUpdated;
        }

        /// <summary>
        /// Saving the user profile of the current time scale
        /// </summary>
        private void SaveLayout()
        {
            // Skips the write when it was already done, when edit mode left View null, or when the
            // control is already gone.
            if (isLayoutSaved || View == null || View.Control.IsDisposed)
                return;

            UserSettings.SetValue("TimeScale", View.TimeScale.ToString());
            UserSettings.Write();

            isLayoutSaved = true;
        }

        /// <summary>
        /// Creating a toolbar
        /// </summary>
        private void InitTooBar(OblaTec.BW2Browser.Controls.ToolBar toolBar)
        {
            if (toolBar == null) return;
            var toolBarMenuItem = toolBar.MenuItem;
            refreshMenuItem = toolBarMenuItem.Add("Refresh", "Refresh", "refresh", "");
            // Refresh runs RefreshData inside an interactive context.
            refreshMenuItem.OnClick += async (s, e) => await this.ExecuteAsInteractiveAsync<IInteractive>(RefreshData);

            var leftCell = toolBar.AddCell(false);
            toolBar.Add(refreshMenuItem, false, leftCell);

            searchTextControl = toolBarMenuItem.AddInput(SearchTextControlName, 150, "SearchFor", "", "TTTGridSearchText");
            // Any property change on the search input triggers a refresh.
            searchTextControl.PropertyChanged += SearchTextControl_PropertyChanged;
            leftCell = toolBar.AddCell(false);
            toolBar.Add(searchTextControl, false, leftCell);
        }

        private void SearchTextControl_PropertyChanged(OblaTec.BW2Browser.Tools.MenuItem sender, string PropertyName)
        {
            refreshMenuItem?.Click();
        }

        private string GetFullTextQuery()
        {
            string searchText = string.Empty;
            var menuItem = hostControl?.ToolBar?.MenuItem;
            if (menuItem != null && menuItem.get_KeyExists(SearchTextControlName))
            {
                // Trims the search text so that input made only of spaces adds no clause.
                searchText = ((InputMenuItem)menuItem[SearchTextControlName]).Text.Trim();
            }

            // An empty result tells RefreshData to add no full-text clause.
            if (string.IsNullOrEmpty(searchText))
                return searchText;

            IFullTextSearch fullTextSearch = ContainerFactory.GetItem<IFullTextSearch>();
            var fulltextSQL = fullTextSearch.GetFulltextSearchSQL(searchText, Constants.CustomerServices.Objects.RentalObject.Id, "RentalObject_ID");

            // Parentheses keep the generated clause grouped when it is joined to the others with
            // AND.
            return $"({fulltextSQL})";
        }

        private async Task RefreshData(IInteractive interactive)
        {
            if (IsClosed) return;
            // Disabling the button during the load keeps a second click from starting another
            // refresh until this one ends.
            if (refreshMenuItem != null)
                refreshMenuItem.Enabled = false;
            try
            {
                // Example: with search text and a host filter F, the result is
                // "RentalObject_Active = 1 AND (fulltext SQL) AND F"; with neither, only active
                // objects are loaded.
                string sql = "RentalObject_Active = 1";
                var fulltextQuery = GetFullTextQuery();
                if (!string.IsNullOrEmpty(fulltextQuery))
                    sql += " AND " + fulltextQuery;

                if (!string.IsNullOrEmpty(hostControl.FilterSQL))
                    sql += " AND " + hostControl.FilterSQL;

                var model = await loader.LoadModelAsync(sql);
                // The model is assigned on the control's UI thread because the load may finish on
                // another thread.
                View.Control.SafeInvoke(c => { View.Model = model; });
            }
            finally
            {
                // Re-enabled in finally so that a failed load does not leave refresh disabled.
                if (!IsClosed && refreshMenuItem != null)
                    refreshMenuItem.Enabled = true;
            }
        }

        private async Task OpenAppointment(IInteractive interactive, long id)
        {
            Portal.OpenItem(id).Show();
            await Task.CompletedTask;
        }

        protected virtual void ResizeAppointment(IInteractive interactive, RentalObjectUsageInfo rentalNote)
        {
            // End is computed from Start plus Duration; for example, a start of 10:00 with a
            // duration of 3 hours gives 13:00. Start.Value throws if Start is null.
            var end = rentalNote.Start.Value + rentalNote.Duration;
            rentalNote.End = end;
            ChangeRentalNote(rentalNote);
        }

        protected virtual void CreateAppointment(IViewCalendarAction a)
        {
            var boi = Portal.ConfigurationInfo.BusinessObjectInfos[Constants.CustomerServices.Objects.RentalNote.Guid];

            a.Caption = boi.CurrentCaption;
            a.LargeImage = Portal.Images.GetImage(boi.PictureKey, new Size(32, 32));
            a.Image = Portal.Images.GetImage(boi.PictureKey, new Size(16, 16));
            a.Action = async interactive =>
                {
                    CreateItem(Constants.CustomerServices.Objects.RentalNote.Guid).Show();
                    await Task.CompletedTask;
                };

            // Creates a new rental note already linked to the clicked resource, with the selected
            // interval as its dates.
            a.CalendarAction = async (interactive, resourceId, interval) =>
            {
                var note = CreateTypedItem<RentalNote>(Constants.CustomerServices.Objects.RentalNote.Guid);
                note.RentalObjectId = resourceId;

                SetRentalNoteDates(note, interval);

                note.Show();
                await Task.CompletedTask;
            };

            // Creating from the calendar is enabled only for intervals that start today or later.
            a.CalendarActionEnabled = (resourseId, interval) => interval.Start.Date >= DateTime.Today;

            a.PopupAction = new ViewPopupActionInfo { BeginGroup = true };
        }

        protected virtual void ChangeRentalNote(RentalObjectUsageInfo rentalNote)
        {
            // A released note is switched to editing so that its dates can be written, and its
            // status is set back before saving. The outer finally closes the note even if the save
            // throws.
            var note = OpenTypedItem<RentalNote>(rentalNote.Id, BusinessItem.OpenStyle.OpenForWrite);
            try
            {
                var editStatusId = note.EditStatusId;

                if (editStatusId == Constants.Sales.Dimensions.EditStatusReleased.Id)
                    note.SetEditStatus_Editing();

                try
                {
                    SetRentalNoteDates(note, new DateTimeInterval(rentalNote.Start.Value, rentalNote.End));
                }
                finally
                {
                    if (editStatusId == Constants.Sales.Dimensions.EditStatusReleased.Id)
                        note.SetRentalNoteEditStatusReleased();
                }

                note.SaveAndClose();
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(note);
            }
        }

        /// <summary>
        /// Sets the dates of rent and the check in / out dates. If the end of the interval is a date without time, it is moved back by one hour.
        /// </summary>
        /// <param name="rentalNote">Note of rent</param>
        /// <param name="interval">Interval</param>
        private void SetRentalNoteDates(RentalNote rentalNote, DateTimeInterval interval)
        {
            // A date-only end means midnight, so moving it back one hour gives 23:00 of the
            // previous day. Ends that carry a time are kept as they are.
            if (interval.End.IsDateOnly())
                interval = new DateTimeInterval(interval.Start, interval.End.AddHours(-1));

            // The same interval is used both for the rent period and for the check-in and
            // check-out dates.
            rentalNote.SetRentDates(interval);
            rentalNote.SetRentInOutDates(interval);
        }

        public string GetIDColumn(OblaTec.BW2Browser.Forms.Control control)
        {
            // Filtering identifies rows by the rental object id column.
            return "RentalObject_ID";
        }

        public string GetFilterKeys(OblaTec.BW2Browser.Forms.Control control)
        {
            // Filter keys are given as one semicolon-separated string.
            return "RentalObject_ID" + ";" + "Product_ID";
        }

        public string GetFilterWizardConfigurationKey(OblaTec.BW2Browser.Forms.Control control)
        {
            // An empty string means no filter wizard configuration key.
            return string.Empty;
        }

        public bool IsMatching(OblaTec.BW2Browser.Forms.Control control, string key)
        {
            // Only an empty key counts as matching.
            return key.IsEmpty();
        }
    }
}
