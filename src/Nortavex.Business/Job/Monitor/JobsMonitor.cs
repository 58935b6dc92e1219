/*
 * Shows today's job engine entries for the current user in a grid inside the host window, with
 * toolbar buttons to refresh the list and cancel selected jobs. OnLayout builds the grid and
 * toolbar, and OnLayoutComplete does a first full load before starting a JobMonitorRefreshService.
 * That service then calls back through the IJobMonitorView members to re-query single entries and
 * repaint. Rows come from a SQL query, their job, status, user and item IDs are turned into text
 * by bulk IBusinessItemTextService lookups, and each row is mapped to a JobViewItemInfo. The
 * refresh button's Enabled flag, guarded by refreshLockObject, marks whether a full refresh or a
 * cancel is already running.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using ToolBar = OblaTec.BW2Browser.Controls.ToolBar;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Common;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Grid;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Utils;

namespace Nortavex.Business.Job.Monitor
{
    public class JobsMonitor : BusinessSuiteBase, JobMonitorRefreshService.IJobMonitorView
    {
        private static readonly TraceSource trace = new TraceSource("Client.JobMonitor");

        /// <summary>
        /// Settings key under which the grid layout is restored in InitView and saved on close;
        /// nameof makes its value the constant's own name.
        /// </summary>
        private const string GridViewSettingsKey = nameof(GridViewSettingsKey);

        private IGridView gridView = null;
        private System.Windows.Forms.Control gridControl = null;
        private OblaTec.BW2Browser.Tools.MenuItem refreshMenuItem = null;
        private OblaTec.BW2Browser.Tools.MenuItem cancelJobsMenuItem = null;
        private InfoMenuItem infoItem = null;

        /// <summary>
        /// Query columns whose numeric IDs are resolved to display text through the text service
        /// dictionaries.
        /// </summary>
        private const string FieldNameForJobId = "JobEngineEntry_ProcessorJob_ID";
        private const string FieldNameForStatus = "JobEngineEntry_Status_Dimension_ID";
        private const string FieldNameForUser = "JobEngineEntry_User_ID";
        private const string FieldNameForItem = "JobEngineEntry_Item01_Item_ID";

        /// <summary>
        /// Guards every read and write of the Enabled flags on the two menu items, because
        /// RefreshData uses the refresh item's Enabled state as its busy flag.
        /// </summary>
        private readonly object refreshLockObject = new object();

        private IBusinessItemTextService businessItemTextService;

        private JobMonitorRefreshService refreshService = null;

        public JobsMonitor()
        {
            // The text service is resolved once and reused for every load and every single-entry
            // reload.
            this.businessItemTextService = ContainerFactory.GetItem<IBusinessItemTextService>(null);
        }

        protected override void OnLayout()
        {
            base.OnLayout();

            // In edit mode no grid is built, so gridView stays null, IsGridControlValid stays
            // false and OnLayoutComplete starts no refresh service.
            if (this.EnteringEditmode)
            {
                return;
            }

            // Expects the host to contain an AnyWindowsControl; the grid is placed inside it and
            // its toolbar receives the buttons.
            var windowsControl = this.Host.GetControls().OfType<AnyWindowsControl>().FirstOrDefault();

            this.gridView = ContainerFactory.GetItem<IGridView>(null);
            // InitView is passed as the init callback, so the columns are defined by the grid view
            // when it calls back; gridView is already assigned, so InitView's null check passes.
            this.gridView.Init(windowsControl.Skin, windowsControl.Container.Backcolor, this.InitView);
            this.gridControl = this.gridView.Control;

            windowsControl.SetControl(this.gridControl);

            this.InitTooBar(windowsControl.ToolBar);
        }

        protected override async void OnLayoutComplete()
        {
            base.OnLayoutComplete();

            // The first full load is awaited before the refresh service starts, so the service's
            // first GetAllEntries call can see a populated model.
            await this.RefreshData();

            if(this.gridView != null)
            {
                this.refreshService = new JobMonitorRefreshService(this);
                this.refreshService.Start();
            }
        }

        protected override void OnClose(ref bool cancel)
        {
            base.OnClose(ref cancel);

            // If the base class or a handler cancelled the close, the window stays open and the
            // refresh service keeps running.
            if (cancel)
            {
                return;
            }

            // The refresh service is disposed before the layout is saved.
            this.refreshService?.Dispose();

            this.SaveLayotToUserSettings();
        }

        private void InitTooBar(ToolBar toolBar)
        {
            if (toolBar == null)
            {
                return;
            }

            // Each button gets its own toolbar cell; the count display is added last, with true as
            // the second argument unlike the two buttons.
            var m = toolBar.MenuItem;

            this.refreshMenuItem = m.Add("Refresh", "Refresh", "table_refresh", "");
            // Both handlers are async lambdas, so a click returns while the work is still awaiting
            // and the Enabled gate decides whether the work runs at all.
            this.refreshMenuItem.OnClick += async (s, e) => await this.RefreshData();
            int cellRefresh = toolBar.AddCell(false);
            toolBar.Add(this.refreshMenuItem, false, cellRefresh);

            this.cancelJobsMenuItem = m.Add("Cancel", "Cancel", "sysdelete", "");
            this.cancelJobsMenuItem.OnClick += async (s, e) => await this.CancelSelectedJobs();
            int cellCancel = toolBar.AddCell(false);
            toolBar.Add(this.cancelJobsMenuItem, false, cellCancel);

            // Shows the record count; RefreshData and InvalidateEntry rewrite its caption.
            this.infoItem = m.AddInfoMenuItem("CountOfItems", String.Empty, "", "");
            int cellInfo = toolBar.AddCell(false);
            toolBar.Add(this.infoItem, true, cellInfo);
        }

        private void InitView()
        {
            if (gridView == null)
            {
                return;
            }

            // Column FieldNames bind to JobViewItemInfo properties by name, and captions are
            // translated through the portal.
            this.gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = this.Portal.Translation.GetTranslationText("Status") },
                FieldName = "Status",
            });

            this.gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = this.Portal.Translation.GetTranslationText("Description") },
                FieldName = "Description",
            });

            this.gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = this.Portal.Translation.GetTranslationText("User") },
                FieldName = "User",
            });

            this.gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = this.Portal.Translation.GetTranslationText("Progress") },
                FieldName = "Progress",
                DisplayType = DisplayTypeEnum.Percentage
            });

            this.gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = this.Portal.Translation.GetTranslationText("Start") },
                FieldName = "Start",
                DisplayFormat = new DisplayFormatInfo { FormatTypeName = nameof(DateTime) }
            });

            this.gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = this.Portal.Translation.GetTranslationText("Finish") },
                FieldName = "Finish",
                DisplayFormat = new DisplayFormatInfo { FormatTypeName = nameof(DateTime) }
            });

            this.gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = this.Portal.Translation.GetTranslationText("Item") },
                FieldName = nameof(JobViewItemInfo.ItemShortText),
            });

            this.gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = this.Portal.Translation.GetTranslationText("Message") },
                FieldName = "Message",
            });

            // Multi-selection lets CancelSelectedJobs act on several rows at once.
            this.gridView.SetMultiSelection(true);

            // After the model is replaced, the grid calls this to find the row that should stay
            // focused, matched by Id.
            this.gridView.InitLocateFunc(r => this.LocateItem(r as JobViewItemInfo));

            // Layout is restored last so the saved layout is applied to columns that already
            // exist.
            this.RestoreLayoutFromUserSettings();
        }

        private void SaveLayotToUserSettings()
        {
            if (this.gridView == null)
            {
                return;
            }

            this.UserSettings.SaveUserSetting(
                key: GridViewSettingsKey,
                action: s => this.gridView.SaveLayoutToStream(s));
        }

        private void RestoreLayoutFromUserSettings()
        {
            if (this.gridView == null)
            {
                return;
            }

            // No fallback is given for a missing key.
            this.UserSettings.LoadUserSetting(
                key: GridViewSettingsKey,
                action: s => this.gridView.TryRestoreLayoutFromStream(s),
                getStream: v => v.GetStream(),
                keyNotExistsFunc: null);
        }

        /// <summary>
        /// Runs the query and mapping inside Task.Run and touches the grid only through SafeInvoke.
        /// The grid model is replaced only when the new list differs from the current one. Errors
        /// are logged, not rethrown, so timer or button callers never see them.
        /// </summary>
        private async Task RefreshData()
        {
            if (!this.IsGridControlValid())
            {
                return;
            }

            lock (this.refreshLockObject)
            {
                // A disabled refresh item means a refresh or cancel is already in progress; this
                // call then returns at once instead of waiting, so overlapping clicks are dropped.
                if (!this.refreshMenuItem.Enabled)
                {
                    return;
                }

                this.refreshMenuItem.Enabled = false;
                this.cancelJobsMenuItem.Enabled = false;
            }

            bool hasData = false;
            try
            {
                await Task.Run(async () =>
                {
                    var resultTable = await this.Portal.GetTableAsync(GetDataSQL());
                    // The window may close while the query runs; then the result is discarded.
                    if (this.IsClosed || resultTable == null)
                    {
                        return;
                    }

                    var rows = resultTable.GetTableRows().ToList();

                    var mediumTextDic = GetMediumTextDicFromRows(rows);
                    var shortTextDic = GetShortTextDicFromRows(rows);

                    var data = rows.Select(r => GetJobViewItem(r, mediumTextDic, shortTextDic)).ToList();
                    List<JobViewItemInfo> currentData = null;
                    // The current model is read through SafeInvoke, the same route used to write
                    // it, before it is compared.
                    this.gridControl.SafeInvoke(c => currentData = this.gridView.Model as List<JobViewItemInfo>, false);

                    // Set before the equality check, so the cancel button reflects whether rows
                    // exist even when the grid is left unchanged.
                    hasData = !data.IsEmpty();

                    if (AreJobViewItemListsEqual(currentData, data))
                    {
                        return;
                    }

                    this.gridControl.SafeInvoke(c =>
                    {
                        this.gridView.Model = data;
                        this.infoItem.CurrentCaption = $"{this.Portal.Translation.GetTranslationText("TTTGridNumberOfRecords")}: {data.Count}";
                        this.gridView.Refresh();
                    }, true);
                });
            }
            catch (Exception e)
            {
                var errorMsg = this.GetErrorMessage(nameof(RefreshData));
                trace.Error1(e, errorMsg);
            }
            finally
            {
                // The buttons are re-enabled only while open; cancel is enabled only when the last
                // query returned rows.
                if (!this.IsClosed)
                {
                    lock (this.refreshLockObject)
                    {
                        this.refreshMenuItem.Enabled = true;
                        this.cancelJobsMenuItem.Enabled = hasData;
                    }
                }
            }
        }

        /// <summary>
        /// Collects three IDs per row for one bulk medium-text lookup; for example, two rows give
        /// six keys, possibly with duplicates such as a shared status or user.
        /// </summary>
        private IDictionary<long, string> GetMediumTextDicFromRows(IEnumerable<ITableRow> rows)
        {
            var dicKeys = rows.SelectMany(m => new long[]
            {
                Convert.ToInt64(m[FieldNameForJobId]),
                Convert.ToInt64(m[FieldNameForStatus]),
                Convert.ToInt64(m[FieldNameForUser]),
            }
            );
            return this.businessItemTextService.GetItemsText(dicKeys, ItemCacheFormat.Medium);
        }

        /// <summary>
        /// Collects the job and item ID per row for one bulk short-text lookup; a null item value
        /// converts to 0 and is requested as well.
        /// </summary>
        private IDictionary<long, string> GetShortTextDicFromRows(IEnumerable<ITableRow> rows)
        {
            var dicKeys = rows.SelectMany(m => new long[]
            {
                Convert.ToInt64(m[FieldNameForJobId]),
                Convert.ToInt64(m[FieldNameForItem]),
            }
            );
            return this.businessItemTextService.GetItemsText(dicKeys, ItemCacheFormat.Short);
        }

        private bool AreJobViewItemListsEqual(List<JobViewItemInfo> currentData, List<JobViewItemInfo> data)
        {
            // An empty or missing current list never counts as equal, so an empty grid is always
            // replaced and its count caption refreshed.
            if (currentData == null || data == null || currentData.Count == 0)
            {
                return false;
            }

            if (currentData.Count != data.Count)
            {
                return false;
            }

            // Compares JSON serializations, so order and every serialized property must match; a
            // row whose progress goes from 40 to 45 changes the JSON and triggers a grid update.
            var jsonForCurrentData = currentData.JsonSerialize();
            var jsonDataJson = data.JsonSerialize();

            if (jsonForCurrentData == jsonDataJson)
            {
                return true;
            }

            return false;
        }

        private string GetErrorMessage(string eventName)
        {
            // Builds the log context from the runtime type name, the business object's code if one
            // is set, and the event name, serialized as XML.
            var info = new LogContextInfo
            {
                SourceType = this.GetType().FullName,
                Code = this.BusinessObject?.Code,
                EventName = eventName,
            };

            return XmlSerializationExtensions.Serialize(info, true);
        }

        /// <summary>
        /// Returns the focused item unchanged when the model is empty or nothing is focused.
        /// Otherwise it returns the model row with the same Id, or null if that job is gone.
        /// </summary>
        private JobViewItemInfo LocateItem(JobViewItemInfo focused)
        {
            var currentData = this.gridView.Model as List<JobViewItemInfo>;

            if (currentData.IsEmpty())
            {
                return focused;
            }

            if (focused == null)
            {
                return focused;
            }

            return currentData.FirstOrDefault(i => i.Id == focused.Id);
        }

        private string GetDataSQL(long? id = null)
        {
            // Selects the current user's entries whose end date, else start date, else the current
            // time falls on today's server date, so entries with neither date always appear. The
            // optional id narrows the query to one entry for InvalidateEntry. Ordering is newest
            // end or start first, and SQL Server places rows where both are null last under DESC.
            return $@"SELECT 
	JobEngineEntry_ID,
	JobEngineEntry_ProcessorJob_ID,
	JobEngineEntry_User_ID,
	JobEngineEntry_ProgressPercent,
	JobEngineEntry_DateStart,
	JobEngineEntry_DateEnd,
	JobEngineEntry_ErrorText,
	JobEngineEntry_Status_Dimension_ID,
    JobEngineEntry_Item01_Item_ID,
    JobEngineEntry_ScheduledDate
FROM terpJobEngineEntries e
JOIN terpProcessorJobs ON ProcessorJob_ID = JobEngineEntry_ProcessorJob_ID
WHERE 
    JobEngineEntry_User_ID = {this.Portal.User.ID} {(id.HasValue ? $" AND JobEngineEntry_ID = {id.Value}" : "")}
    AND CAST(COALESCE(JobEngineEntry_DateEnd, JobEngineEntry_DateStart, GETDATE()) as DATE) = CAST(GETDATE() AS DATE)
ORDER BY COALESCE(JobEngineEntry_DateEnd, JobEngineEntry_DateStart) DESC";
        }

        /// <summary>
        /// The dictionary indexers need the text service to have returned text for every requested
        /// ID; a missing one throws KeyNotFoundException, which RefreshData logs. Job text is split
        /// into the short Code and the medium Description.
        /// </summary>
        private JobViewItemInfo GetJobViewItem(ITableRow row, IDictionary<long, string> mediumTextdic, IDictionary<long, string> shortTextDic)
        {
            long rowId = Convert.ToInt64(row[FieldNameForJobId]);
            var shorttext = shortTextDic[rowId];
            var mediumText = mediumTextdic[rowId];

            long status = Convert.ToInt64(row[FieldNameForStatus]);
            var statusText = mediumTextdic[status];

            long user = Convert.ToInt64(row[FieldNameForUser]);
            var userText = mediumTextdic[user];

            // The null check covers only a null reference; item 0 means no item and gives null
            // text.
            long item = Convert.ToInt64(row[FieldNameForItem] ?? 0);
            var itemText = item == 0 ? null : shortTextDic[item];

            // Convert.ToDateTime turns a null value into DateTime.MinValue, which is then mapped
            // to null for Start and Finish; ScheduledDate keeps MinValue.
            DateTime dateStart = Convert.ToDateTime(row["JobEngineEntry_DateStart"]);
            DateTime dateEnd = Convert.ToDateTime(row["JobEngineEntry_DateEnd"]);
            DateTime scheduledDate = Convert.ToDateTime(row["JobEngineEntry_ScheduledDate"]);

            return new JobViewItemInfo
            {
                Id = Convert.ToInt64(row["JobEngineEntry_ID"]),
                Status = statusText,
                StatusId = status,
                Code = shorttext,
                Description = mediumText,
                User = userText,
                Progress = Convert.ToInt32(row["JobEngineEntry_ProgressPercent"]),
                Start = dateStart == DateTime.MinValue ? (DateTime?)null : dateStart,
                Finish = dateEnd == DateTime.MinValue ? (DateTime?)null : dateEnd,
                ScheduledDate = scheduledDate,
                Message = row["JobEngineEntry_ErrorText"]?.ToString(),
                ItemShortText = itemText,
            };
        }

        /// <summary>
        /// Does nothing when closed or when no rows are selected. Otherwise it disables both
        /// buttons, asks for confirmation, cancels each selected entry, and in all cases refreshes
        /// afterwards.
        /// </summary>
        private async Task CancelSelectedJobs()
        {
            if (this.IsClosed)
            {
                return;
            }

            var selectedItems = this.gridView.GetSelected().Cast<JobViewItemInfo>().ToList();

            if (selectedItems.IsEmpty())
            {
                return;
            }

            lock (this.refreshLockObject)
            {
                this.refreshMenuItem.Enabled = false;
                this.cancelJobsMenuItem.Enabled = false;
            }

            try
            {
                // Declining still runs the finally block, which re-enables and reloads.
                var result = this.MsgBox("Are you sure?", "Prime", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo, null, "");
                if (result != MessageBoxButton.Yes)
                {
                    return;
                }

                foreach (var jobItem in selectedItems)
                {
                    // Each entry is opened by Id and closed in a finally, so it is closed even if
                    // SetStatusCancelled throws; a throw stops the loop, leaving later entries
                    // uncancelled, and is logged and rethrown.
                    var jee = this.Portal.OpenItem(jobItem.Id) as JobEngineEntry;
                    try
                    {
                        jee.SetStatusCancelled();
                    }
                    finally
                    {
                        jee.Close();
                    }
                }
            }
            catch (Exception e)
            {
                var errorMsg = this.GetErrorMessage(nameof(this.CancelSelectedJobs));
                trace.Error1(e, errorMsg);

                throw;
            }
            finally
            {
                if (!this.IsClosed)
                {
                    lock (this.refreshLockObject)
                    {
                        // The refresh item must be enabled before RefreshData runs, because
                        // RefreshData returns immediately while it is disabled; RefreshData then
                        // restores the cancel button from the new data.
                        this.refreshMenuItem.Enabled = true;
                    }

                    await this.RefreshData();
                }
            }
        }

        /// <summary>
        /// Shared guard for full and single-entry reloads: the window must be open and the grid
        /// created and not disposed.
        /// </summary>
        private bool IsGridControlValid()
        {
            return !this.IsClosed
                && this.gridView != null
                && this.gridControl != null
                && !this.gridControl.Disposing
                && !this.gridControl.IsDisposed;
        }

        bool JobMonitorRefreshService.IJobMonitorView.IsRefreshSupported() => this.IsGridControlValid();

        /// <summary>
        /// Does nothing; whole-list reloads happen only through RefreshData in this class.
        /// </summary>
        void JobMonitorRefreshService.IJobMonitorView.ReloadAllEntries() { }

        /// <summary>
        /// The entry is cast back to JobViewItemInfo because GetAllEntries hands out the grid's own
        /// objects. The entry is re-queried by Id, synchronously on the caller's thread, with
        /// GetTableNoCacheUpdate. Failures are logged under RefreshData's name and rethrown to the
        /// caller.
        /// </summary>
        void JobMonitorRefreshService.IJobMonitorView.InvalidateEntry(JobMonitorRefreshService.IJobEntry jobEntry)
        {
            var item = (JobViewItemInfo)jobEntry;

            if (!this.IsGridControlValid())
            {
                return;
            }

            try
            {
                var resultTable = this.Portal.GetTableNoCacheUpdate(GetDataSQL(item.Id));
                if (this.IsClosed || resultTable == null)
                {
                    return;
                }

                var rows = resultTable.GetTableRows().ToList();

                var mediumTextDic = GetMediumTextDicFromRows(rows);
                var shortTextDic = GetShortTextDicFromRows(rows);

                var data = resultTable.GetTableRows().Select(r => GetJobViewItem(r, mediumTextDic, shortTextDic)).ToList();

                // An empty result is never equal to the one-element list, so a job that left the
                // query, for example one that ended on an earlier day, goes to the removal branch.
                if (this.AreJobViewItemListsEqual(new List<JobViewItemInfo>() { item }, data))
                {
                    return;
                }

                this.gridControl.SafeInvoke(c =>
                {
                    // A vanished job is removed from the model and the count caption is updated; a
                    // changed one is updated in place with CopyFrom, so the grid keeps the same
                    // object. No repaint happens here.
                    if (data.IsEmpty())
                    {
                        var currentData = this.gridView.Model as List<JobViewItemInfo>;
                        currentData.Remove(item);

                        this.infoItem.CurrentCaption = $"{this.Portal.Translation.GetTranslationText("TTTGridNumberOfRecords")}: {currentData.Count}";
                    }
                    else
                    {
                        item.CopyFrom(data.First());
                    }
                }, false);
            }
            catch (Exception e)
            {
                var errorMsg = this.GetErrorMessage(nameof(RefreshData));
                trace.Error1(e, errorMsg);

                throw;
            }
        }

        void JobMonitorRefreshService.IJobMonitorView.ReloadInvalidatedEntries()
        {
            // Repaints the grid once after the service has invalidated its entries.
            gridControl.SafeInvoke(c => this.gridView.Refresh(), false);
        }

        IEnumerable<JobMonitorRefreshService.IJobEntry> JobMonitorRefreshService.IJobMonitorView.GetAllEntries()
        {
            // As an iterator, this reads the model only when enumeration starts, not when the
            // method is called; a null model yields an empty sequence.
            List<JobViewItemInfo> items = null;
            gridControl.SafeInvoke(c => items = gridView.Model as List<JobViewItemInfo>, false);

            if (items == null)
            {
                yield break;
            }

            foreach (var jobEntry in items)
            {
                yield return jobEntry;
            }
        }
    }
}
