/*
 * Builds the reports menu for the selected records and runs the report the user picks. Reports the
 * user may read that are marked for the desktop client are gathered once into a cache mapping each
 * business object id to its report ids. Item events on report objects clear that cache, so the
 * next request rebuilds it. Menu building intersects the cached sets of all selected business
 * objects, groups the reports by type and caption, and puts the report GUID and type GUID into
 * each action key. InvokeReportAction decodes that key, checks read permission and starts a
 * ReportEngine in show or design mode.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using OblaTec.BW2Global;
using static Nortavex.Business.Constants.Reports.Groups;
using OblaTec.BusinessSuite.Reports;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Infos;
using static OblaTec.BusinessSuite.Reports.ReportEngine;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;
using Nortavex.Utils;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.BusinessObjects.SharedActions;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using MenuItem = OblaTec.BW2Browser.Tools.MenuItem;

namespace Nortavex.Business.Common
{
    public class ReportActionService : IReportActionService, IDisposable
    {
        /// <summary>
        /// Trace source for the cache build and reset messages.
        /// </summary>
        private static readonly TraceSource trace = new TraceSource("Portal.Printing");
        /// <summary>
        /// Ids of the business objects in the Reports group; every cached report is read from one
        /// of these.
        /// </summary>
        private static readonly long[] reportBoids = Reports.MemberIds.ToArray();
        private readonly Portal portal;
        /// <summary>
        /// Maps a business object id to the ids of reports available for it. Null means not built
        /// yet or reset, and GetOrLoadReportsCache then rebuilds it on demand.
        /// </summary>
        private Dictionary<long, HashSet<long>> reportsCache;

        public ReportActionService(Portal portal)
        {
            this.portal = portal;
            // Subscribed for the service's lifetime; Dispose removes the same three handlers.
            this.portal.Application.ItemCreated += Application_ItemEvent!;
            this.portal.Application.ItemUpdated += Application_ItemEvent!;
            this.portal.Application.ItemDelete += Application_ItemEvent!;
        }

        public void AddReportAction(SharedActions sharedActions)
        {
            // Without a ReportsMenu entry nothing is added.
            var rootMenuItem = sharedActions.MenuItem.FindMenuItem("ReportsMenu");
            if (rootMenuItem == null)
            {
                return;
            }

            // Duplicates are removed so each business object enters the intersection once; with no
            // common report the menu stays but is disabled.
            var reportIds = GetReportIds(sharedActions.BOIDs.Distinct().ToList());
            if (reportIds.Count == 0)
            {
                rootMenuItem.Enabled = false;
                return; 
            }

            if (rootMenuItem.CurrentCaption.IsEmpty())
            {
                rootMenuItem.SetCaptionKey("Reports");
            }

            // Reports are grouped by type, then action data with separators and keys is built and
            // appended in that order.
            var sortedReportIds = GetSortedByTypeReportIds(reportIds);

            var actionInfoDatas = GetSharedActionInfoData(sortedReportIds);
            AddMenuItemToSharedActions(actionInfoDatas, rootMenuItem, sharedActions);
        }

        /// <summary>
        /// Handles keys built by GetSharedActionInfoData, invokereport:reportGuid:typeGuid, with a
        /// fourth segment when chosen in design mode. Keys with fewer than three segments are
        /// ignored.
        /// </summary>
        public void InvokeReportAction(long itemId, BusinessObjectInfo boi, ActionMenuItem actionMenuItem)
        {
            var keyInfos = actionMenuItem.Key.Split(':');
            if (keyInfos.Length < 3)
            {
                return;
            }
            var reportGuid = keyInfos[1];
            var id = keyInfos[2];
            // Design mode depends only on a fourth segment being present, not on its text.
            var inDesignMode = keyInfos.Length == 4;
            var relatedItemIds = actionMenuItem.ActionCallerInfo.RelatedItemIDRange;
            // The report-type segment picks the invocation: data reports check each record,
            // selection reports pass the selection, and SQL reports run without ids.
            switch (GetReportOrientation(id))
            {
                case ReportOrientation.Dataset:
                    InvokeDatasetReport(reportGuid, boi, itemId, relatedItemIds, inDesignMode);
                    break;
                case ReportOrientation.Selection:
                    CheckPermissionAndInvokeReport(reportGuid, boi, itemId, inDesignMode, relatedItemIds, relatedItemIds);
                    // After one run over the whole selection the multi-action answer becomes
                    // Cancel; the dataset path leaves it unchanged.
                    actionMenuItem.ActionCallerInfo.MultiActionAnswer = OblaTec.BW2Browser.Forms.MessageBoxButton.Cancel;
                    break;
                case ReportOrientation.SQL:
                    CheckPermissionAndInvokeReport(reportGuid, boi, itemId, inDesignMode, null, null);
                    actionMenuItem.ActionCallerInfo.MultiActionAnswer = OblaTec.BW2Browser.Forms.MessageBoxButton.Cancel;
                    break;
                default:
                    break;
            }
        }
        /// <summary>
        /// Returns the same action data used for the menu without touching any menu, or an empty
        /// list when the business objects share no report.
        /// </summary>
        public IReadOnlyList<ChildActionInfo> GetReportActionsData(long[] boids)
        {
            var reportIds = GetReportIds(boids);
            if (reportIds.Count == 0)
            {
                return [];
            }

            var sortedReportIds = GetSortedByTypeReportIds(reportIds);

            return GetSharedActionInfoData(sortedReportIds);
        }

        

        /// <summary>
        /// Checks read permission on the calling item with the business object's group, then on
        /// each related record with the report's security group. Example: ids [5, 8, 9] with an
        /// ActiveReport run once with ids [5] and related ids [5, 8, 9]. Other report types run
        /// three times, once per id.
        /// </summary>
        private void InvokeDatasetReport(string reportGuid, BusinessObjectInfo boi, long itemId, long[] relatedItemIds, bool inDesignMode)
        {
            CheckReportPermission(itemId, boi);
            var reportId = portal.GetItemIDbyGUID(reportGuid);
            var reportSecGroupGuid = portal.Cache.GetItemText(reportId, "[{Report_SecurityGroup_Guid}]");
            foreach (var id in relatedItemIds)
            {
                CheckReportPermission(id, boi, reportSecGroupGuid);
            }
            // With no related records nothing runs, though the calling item's permission has
            // already been checked.
            if (relatedItemIds.Length == 0)
            {
                return;
            }
            var reportBoGuid = portal.GetItemBOGUID(reportId);
            if (ReportEngine.GetReportType(reportBoGuid) == ReportType.ActiveReport)
            {
                InvokeReport(reportGuid, inDesignMode, new long[] { relatedItemIds[0] }, relatedItemIds);
            }
            else
            {
                foreach (var id in relatedItemIds)
                {
                    InvokeReport(reportGuid, inDesignMode, new long[] { id });
                }
            }
        }

        private void CheckPermissionAndInvokeReport(string reportGuid, BusinessObjectInfo boi, long itemId, bool inDesignMode, long[]? ids, long[]? relatedItemIds)
        {
            CheckReportPermission(itemId, boi);
            InvokeReport(reportGuid, inDesignMode, ids, relatedItemIds);
        }

        /// <summary>
        /// A null ids selects the constructor without ids, used for SQL reports; otherwise ids and
        /// related ids are passed through. Design mode checks the report out before opening the
        /// designer. Errors are logged and rethrown, and the engine is disposed in every case.
        /// </summary>
        private void InvokeReport(string reportGUID, bool inDesignMode, long[]? ids = null, long[]? relatedItemIds = null)
        {
            ReportEngine? reportEngine = null;
            try
            {
                if (ids == null)
                {
                    reportEngine = new ReportEngine(portal.Application.StartItem, reportGUID, inDesignMode, false);
                }
                else
                {
                    reportEngine = new ReportEngine(portal.Application.StartItem, reportGUID, ids, inDesignMode, relatedItemIds);
                }
                if (inDesignMode)
                {
                    ReportManager.CheckOut(portal.Application.StartItem, reportGUID);
                    reportEngine.DesignReport();
                }
                else
                {
                    reportEngine.ShowReport();
                }
            }
            catch (Exception ex)
            {
                portal.Trace.Log(ex);
                throw;
            }
            finally
            {
                reportEngine?.Dispose();
            }
        }

        /// <summary>
        /// An empty group GUID falls back to the business object's security group. Missing read
        /// permission on the item is logged and raised as BW2SecurityException.
        /// </summary>
        private void CheckReportPermission(long itemId, BusinessObjectInfo boi, string secGroupGUID = "")
        {
            var SecGroup = secGroupGUID.IsEmpty() ? boi.SecurityGroupGUID : secGroupGUID;
            if (!portal.User.HasPermission(SecGroup, ItemPermission.Read, boi, itemId))
            {
                portal.Trace.Log($"No report process permission on {boi.CurrentCaption} for {itemId}", boi);
                throw new BW2SecurityException("NoReportProcessPermission");
            }
        }

        /// <summary>
        /// Returns only reports available for every given business object by intersecting their
        /// cached sets: e.g. {1,2,3} and {2,3,4} give {2,3}. A business object with no entry, or
        /// any exception while reading the cache, yields an empty list.
        /// </summary>
        private IReadOnlyList<long> GetReportIds(IReadOnlyList<long> itemBoids)
        {
            if (!itemBoids.Any())
            {
                return [];
            }
            try
            {
                var reportBoidsToIdsCache = GetOrLoadReportsCache();
                // If any selected business object has no reports, the result is empty.
                if (!reportBoidsToIdsCache.TryGetValue(itemBoids.First(), out var reportIdsWithPermission))
                {
                    return [];
                }
                
                foreach (var boid in itemBoids.Skip(1))
                {
                    if (!reportBoidsToIdsCache.TryGetValue(boid, out var reportIds))
                    {
                        return [];
                    }
                    // Intersect builds a new set, so the cached set of the first business object
                    // is never altered.
                    reportIdsWithPermission = reportIdsWithPermission.Intersect(reportIds).ToHashSet();
                }
                return reportIdsWithPermission.ToList();
            }
            catch
            {
                return [];
            }
            
        }

        private Dictionary<long, HashSet<long>> GetOrLoadReportsCache()
        {
            // The field is read once into a local, so a reset on another thread between the null
            // check and the return cannot hand back null.
            var reportBoIdsToReportIds = reportsCache;
            if (reportBoIdsToReportIds != null)
            {
                return reportBoIdsToReportIds;
            }
            trace.Verbose0("Building reports cache...");

            reportBoIdsToReportIds = new Dictionary<long, HashSet<long>>();
            foreach (var reportBoid in reportBoids)
            {
                var reportIds = portal.Cache.GetCachedIDs(reportBoid);
                foreach (var reportId in reportIds)
                {
                    bool availableInDesktop = false;
                    // Reports whose desktop flag cannot be read or is false are left out.
                    if (!portal.Cache.TryGetItemBoolean(reportId, "[{Report_AvailableOnDesktopClient}]",
                            ref availableInDesktop))
                    {
                        continue;
                    } 
                    if (!availableInDesktop)
                    {
                        continue;
                    }
                    var reportSGGUID = portal.Cache.GetItemText(reportId, "[{Report_SecurityGroup_Guid}]");
                    // A text starting with "[{" is treated as no security group, so the permission
                    // check gets an empty GUID.
                    if (reportSGGUID.StartsWith("[{"))
                    {
                        reportSGGUID = string.Empty;
                    }
                    // Permission is checked for the user without any item, so the cache holds what
                    // the user could read when it was built.
                    if (!portal.User.HasPermissionStatic(reportSGGUID, ItemPermission.Read, null, 0, null))
                    {
                        continue;
                    }
                    var boId = portal.Cache.GetItemID(reportId, "[{Report_BusinessObject_ID}]");
                    IReadOnlyList<long> businessObjects;
                    // A report bound to a business object group is registered under each member of
                    // the group, otherwise under its single business object.
                    if (!portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(boId))
                    {
                        System.Collections.Generic.List<long> boIds = new System.Collections.Generic.List<long>() { boId };
                        businessObjects = boIds;
                    }
                    else
                    {
                        businessObjects = portal.ConfigurationInfo.BusinessObjectGroupInfos[boId].GetMemberIds();
                    }

                    foreach (var referencedBoid in businessObjects)
                    {
                        // The first report for a business object creates its set; later ones are
                        // added, and a repeated id is absorbed by the set.
                        if (!reportBoIdsToReportIds.TryGetValue(referencedBoid, out var existingReportIds))
                        {
                            existingReportIds = [reportId];
                            reportBoIdsToReportIds.Add(referencedBoid, existingReportIds);
                        }
                        else
                        {
                            existingReportIds.Add(reportId);
                        }
                    }
                }
            }

            // Publishes the finished map in one step. If two threads build at once, each returns
            // its own map and the later exchange stays in the field.
            Interlocked.Exchange(ref reportsCache, reportBoIdsToReportIds);
            return reportBoIdsToReportIds;
        }

        /// <summary>
        /// Groups reports under a key "typeCaption///typeGuid" and inside it by report caption,
        /// both sorted by key. Example: two reports of type T with GUID G and captions X and Y
        /// become {"T///G": {X: id1, Y: id2}}. The type id is read as text and converted with
        /// Convert.ToInt64.
        /// </summary>
        private SortedList<string, SortedList<string, long>> GetSortedByTypeReportIds(IEnumerable<long> reportIds)
        {
            var reportIdsByType = new SortedList<string, SortedList<string, long>>();
            foreach (var reportId in reportIds)
            {
                var valueReportId = Convert.ToInt64(portal.Cache.GetItemText(reportId, "[{Report_Type_Dimension_ID}]"));
                var reportTypeGuid = portal.GetItemGUIDbyID(valueReportId);
                var typeKey = portal.Cache.GetItemTextMedium(valueReportId) + @"///" + reportTypeGuid;
                var captionKey = portal.Cache.GetItemTextMedium(reportId);
                if (reportIdsByType.ContainsKey(typeKey))
                {
                    AddReportIdWithTypeCollision(reportIdsByType, typeKey, captionKey, reportId);
                }
                else
                {
                    var dictByCaption = new SortedList<string, long>
                    {
                        { captionKey, reportId }
                    };
                    reportIdsByType.Add(typeKey, dictByCaption);
                }
            }
            return reportIdsByType;
        }

        /// <summary>
        /// Gives a repeated caption within a type the suffix ¦¦¦¦n with the smallest free n from 0.
        /// A second "X" becomes "X¦¦¦¦0" and a third "X¦¦¦¦1", and ExtractBaseCaption strips the
        /// suffix again for display.
        /// </summary>
        private void AddReportIdWithTypeCollision(SortedList<string, SortedList<string, long>> reportIdsByType, string key, string caption, long reportId)
        {
            var existingReportsByCaption = reportIdsByType[key];
            if (existingReportsByCaption.ContainsKey(caption))
            {
                var counter = 0;
                while (existingReportsByCaption.ContainsKey($"{caption}¦¦¦¦{counter}"))
                {
                    counter++;
                }
                caption = $"{caption}¦¦¦¦{counter}";
            }
            existingReportsByCaption.Add(caption, reportId);
            reportIdsByType[key] = existingReportsByCaption;
        }

        /// <summary>
        /// Emits the actions in sorted order. When there is more than one type group, each group,
        /// the first included, starts with a separator. The type GUID after "///" goes into the key
        /// that InvokeReportAction later splits.
        /// </summary>
        private IReadOnlyList<ChildActionInfo> GetSharedActionInfoData(SortedList<string, SortedList<string, long>> reportIdsByType)
        {
            var actionInfoDatas = new List<ChildActionInfo>();
            foreach (var reportTypes in reportIdsByType)
            {
                var reportTypeGuid = reportTypes.Key.Split(new[] { @"///" }, StringSplitOptions.None)[1];
                if (reportIdsByType.Count > 1)
                {
                    actionInfoDatas.Add(new SeparatorActionItem());
                }

                foreach (var report in reportTypes.Value)
                {
                    var boid = portal.Cache.GetItemBOID(report.Value);
                    var reportGuid = portal.GetItemGUIDbyID(report.Value);
                    (var pictureKey, var captionKey) = GetPictureKeyAndCaptionKey(boid, report.Key);

                    // Designer mode is read from the current keyboard state for each entry and
                    // gives a :design key with the edit picture.
                    if (ShowInDesignerMode())
                    {
                        actionInfoDatas.Add(new ChildActionInfo { Key = $"invokereport:{reportGuid}:{reportTypeGuid}:design", CaptionKey = captionKey, PictureKey = "edit" });
                    }
                    else
                    {
                        actionInfoDatas.Add(new ChildActionInfo { Key = $"invokereport:{reportGuid}:{reportTypeGuid}", CaptionKey = captionKey, PictureKey = pictureKey });
                    }
                }
            }
            return actionInfoDatas;
        }
        /// <summary>
        /// Separators become menu separators; every other entry becomes an action with its key,
        /// caption and picture.
        /// </summary>
        private void AddMenuItemToSharedActions(IReadOnlyList<ChildActionInfo> actionInfoDatas, MenuItem rootMenuItem, SharedActions sharedActions)
        {
            foreach (var actionInfoData in actionInfoDatas)
            {
                if (actionInfoData is SeparatorActionItem)
                {
                    sharedActions.AddSeparatorToMenu(rootMenuItem);
                }
                else
                {
                    sharedActions.AddActionToMenu(rootMenuItem,
                                                    actionInfoData.Key,
                                                    actionInfoData.CaptionKey,
                                                    actionInfoData.PictureKey,
                                                    "",
                                                    null);
                }
            }
        }

        /// <summary>
        /// Picks the icon and display caption from the report's business object type, replacing an
        /// empty base caption with the translated default for that type. Excel and SpreadSheet
        /// share the .xls icon. An unlisted type keeps an empty picture and the base caption.
        /// </summary>
        private (string pictureKey, string captionKey) GetPictureKeyAndCaptionKey(long boid, string reportCaptionKey)
        {

            var reportBOGuid = portal.GetItemGUIDbyID(boid);
            ReportType reportType = GetReportType(reportBOGuid);
            var pictureKey = string.Empty;
            var captionKey = ExtractBaseCaption(reportCaptionKey);
            switch (reportType)
            {
                case ReportType.ActiveReport:
                    pictureKey = "reporttemplate";
                    captionKey = GetReportCaption(captionKey, "ExportToActiveReport");
                    break;
                case ReportType.Excel:
                    pictureKey = ".xls";
                    captionKey = GetReportCaption(captionKey, "ExportToExcel");
                    break;
                case ReportType.Word:
                    pictureKey = ".doc";
                    captionKey = GetReportCaption(captionKey, "ExportToWord");
                    break;
                case ReportType.HTML:
                    pictureKey = ".html";
                    captionKey = GetReportCaption(captionKey, "ExportToHTML");
                    break;
                case ReportType.SpreadSheet:
                    pictureKey = ".xls";
                    captionKey = GetReportCaption(captionKey, "ExportToSpreadSheet");
                    break;
            }
            return (pictureKey, captionKey);
        }
        private string GetReportCaption(string caption, string defaulCaptionKey)
        {
            if (caption.IsEmpty())
            {
                return portal.Translation.GetFieldCurrentCaption(defaulCaptionKey);
            }
            else
            {
                return caption;
            }
        }
        /// <summary>
        /// Cuts a caption at the first ¦¦¦¦, undoing the suffix added on caption collisions;
        /// captions without it are returned unchanged.
        /// </summary>
        private string ExtractBaseCaption(string caption)
        {
            if (caption.IsEmpty())
                return string.Empty;
            var baseCaptionEnds = caption.IndexOf("¦¦¦¦");
            if (baseCaptionEnds < 0)
            {
                return caption;
            }
            else
            {
                return caption.Substring(0, baseCaptionEnds);
            }
        }
        /// <summary>
        /// True only while Alt is held and the user is a solution developer.
        /// </summary>
        private bool ShowInDesignerMode()
        {
            if (((Control.ModifierKeys & Keys.Alt) == Keys.Alt) && portal.User.IsSolutionDeveloper)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// A created, updated or deleted item of a report business object drops the cache; items of
        /// other business objects are ignored.
        /// </summary>
        private void Application_ItemEvent(long itemId, BusinessObjectInfo boi)
        {
            if (Reports.IsMember(boi.ID))
            {
                trace.Verbose0("Resetting reports cache...");
                reportsCache = null;
            }
        }

        /// <summary>
        /// Detaches the handlers added in the constructor; nothing else is released.
        /// </summary>
        public void Dispose()
        {
            if (portal != null)
            {
                portal.Application.ItemCreated -= Application_ItemEvent!;
                portal.Application.ItemUpdated -= Application_ItemEvent!;
                portal.Application.ItemDelete -= Application_ItemEvent!;
            }
        }
    }
}
