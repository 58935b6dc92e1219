/*
 * Builds an administration overview of live portal activity with four lists: open sessions, item
 * locks, checked-out documents and per-user session counts. GetView fills a
 * CurrentActivitiesViewInfo with four async loaders, unlock and terminate actions, translated
 * captions and settings accessors, initialises the view with it, and then subscribes to lock,
 * unlock and server events that ask that info object to refresh. OnDispose removes those
 * subscriptions again. OnCreate must run before GetView, because GetView, the handlers and
 * OnDispose all use the portal field that OnCreate sets. Each loader queries the database and
 * returns an empty list if the item closed while it waited. Otherwise it resolves user display
 * texts in one batch and maps each row to an info object.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Drawing;
using System.Collections;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.ImageCache;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Global;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.PortalAdministration.CurrentActivitiesOverview;
using Nortavex.ObjectModel;

namespace Nortavex.Business.PortalAdministration
{
    public class CurrentActivitiesOverviewItem : OverviewBaseItem
    {
        /// <summary>
        /// Portal_ServerEvent triggers a refresh only for server events whose type ID is in this
        /// list. It ignores every other event type.
        /// </summary>
        private static readonly List<int> serverEventsIds = new List<int> { 3, 4 };

        readonly ISessionService sessionService;
        readonly IBusinessItemTextService businessItemTextService;
        /// <summary>
        /// Assigned in GetView and read by the event handlers with a null-conditional call, so
        /// events that arrive before GetView has run refresh nothing.
        /// </summary>
        private CurrentActivitiesViewInfo currentActivitiesViewInfo;

        /// <summary>
        /// The settings getter and saver in GetView both use this key, so the getter reads back
        /// what the saver stored.
        /// </summary>
        public const string CurrentActivitiesUserSettingsKey = "CurrentActivitiesUserSettingsInfo";
        private Portal portal;

        /// <summary>
        /// Both services come from the container at construction, so they are available to the
        /// loaders and TerminateSessions whenever the view calls them.
        /// </summary>
        public CurrentActivitiesOverviewItem()
        {
            this.sessionService = ContainerFactory.GetItem<ISessionService>();
            this.businessItemTextService = ContainerFactory.GetItem<IBusinessItemTextService>();
        }

        public override string SingleSettingsFormKey => "CurrentActivitiesOverview_SingleFormKey";
        
        protected override void OnCreate()
        {
            base.OnCreate();
            // Keeps the portal in a field, so GetView, the event handlers and OnDispose all work
            // against the same instance.
            this.portal = this.Portal;
        }

        public async override Task<INavigationItemView> GetView()
        {
            var View = ContainerFactory.GetItem<ICurrentActivitiesView>();

            // The view calls the four LoadDataFunc delegates itself to fill its lists. The unlock
            // and terminate entries share the same "Delete" icon at 16x16.
            currentActivitiesViewInfo = new CurrentActivitiesViewInfo()
            {
                CurrentActivities_LoadDataFunc = GetCurrentActivitiesData,
                LockedItems_LoadDataFunc = GetLockedItemsData,
                CheckedOutDocs_LoadDataFunc = GetCheckedOutDocsData,
                Sessions_LoadDataFunc = GetSessionsData,
                OpenItemAction = OpenItem,
                OnCloseAction = () => Close(),
                CurrentSessionsCaptions = new CurrentSessionsCaption()
                {
                    GroupName = this.portal.Translation.GetTranslationText("CurrentActivityInfo.GroupName"),
                    ComputerNameColumnCaption = this.portal.Translation.GetTranslationText("CurrentActivityInfo.ComputerName"),
                    LastActiveColumnCaption = this.portal.Translation.GetTranslationText("CurrentActivityInfo.LastActive"),
                    UserColumnCaption = this.portal.Translation.GetTranslationText("CurrentActivityInfo.User"),
                    StartColumnCaption = this.portal.Translation.GetTranslationText("CurrentActivityInfo.Start")
                },
                CurrentlyLockedItemsCaptions = new CurrentlyLockedItemsCaption()
                {
                    GroupName = this.portal.Translation.GetTranslationText("LockedItemInfo.GroupName"),
                    ComputerNameColumnCaption = this.portal.Translation.GetTranslationText("LockedItemInfo.ComputerName"),
                    DateColumnCaption = this.portal.Translation.GetTranslationText("LockedItemInfo.Date"),
                    RecordColumnCaption = this.portal.Translation.GetTranslationText("LockedItemInfo.Record")
                },
                CheckedOutDocumentsCaptions = new CheckedOutDocumentsCaption()
                {
                    GroupName = this.portal.Translation.GetTranslationText("CheckedOutDocsInfo.GroupName"),
                    DocumentNameColumnCaption = this.portal.Translation.GetTranslationText("CheckedOutDocsInfo.DocumentName"),
                    LockedByColumnCaption = this.portal.Translation.GetTranslationText("CheckedOutDocsInfo.LockedBy"),
                    LockedOnColumnCaption = this.portal.Translation.GetTranslationText("CheckedOutDocsInfo.LockedOn"),
                    LockedSinceColumnCaption = this.portal.Translation.GetTranslationText("CheckedOutDocsInfo.LockedSince"),
                },
                SessionsCaptions = new SessionsCaption()
                {
                    GroupName = this.portal.Translation.GetTranslationText("SessionInfo.GroupName"),
                    CountColumnCaption = this.portal.Translation.GetTranslationText("SessionInfo.Count"),
                    DateColumnCaption = this.portal.Translation.GetTranslationText("SessionInfo.Date"),
                    TypeColumnCaption = this.portal.Translation.GetTranslationText("SessionInfo.Type"),
                    UserColumnCaption = this.portal.Translation.GetTranslationText("SessionInfo.User"),
                },
                GetWidgetSettingsFunc = () => this.GetOverviewSettings<CurrentActivitiesUserSettingsInfo>(CurrentActivitiesUserSettingsKey),
                SaveWidgetSettingsAction = settObj => this.SaveOverviewSettings(settObj, CurrentActivitiesUserSettingsKey),
                UnlockItemFunc = UnlockItems,
                UnlockItemCaption = this.portal.Translation.GetTranslationText("Unlock"),
                UnlockItemIcon = this.portal.Images.GetImage("Delete", new Size(16,16)),
                TerminateSessionFunc = TerminateSessions,
                TerminateSessionCaption = this.portal.Translation.GetTranslationText("Terminate"),
                TerminateSessionIcon = this.portal.Images.GetImage("Delete", new Size(16, 16)),
                CurrentUserId = this.portal.User.ID,
            };

            // The event subscriptions follow the assignment of currentActivitiesViewInfo, so a
            // handler that fires from here on has a target to refresh.
            View.Init(currentActivitiesViewInfo);

            this.Application.ItemLocked += ItemLockProcessing;
            this.Application.ItemUnlocked += ItemLockProcessing;
            this.portal.ServerEvent += Portal_ServerEvent;

            // The view already exists, so Task.FromResult only wraps it and no real asynchronous
            // work is done.
            return await Task.FromResult(View);
        }

        private void Portal_ServerEvent(ServerEvent se)
        {
            // The IsClosed check stops a closed overview from reloading data in response to events
            // that are still delivered.
            if (!this.IsClosed && serverEventsIds.Contains(se.ServerEvent_Type_ID))
            {
                currentActivitiesViewInfo?.RefreshData();
            }
        }
        /// <summary>
        /// Both ItemLocked and ItemUnlocked route here, and the item ID and business object info
        /// are ignored. Any lock change in the application reloads the view's data.
        /// </summary>
        private void ItemLockProcessing(long ItemID, BusinessObjectInfo boi)
        {
            if (!this.IsClosed)
            {
                currentActivitiesViewInfo?.RefreshData();
            }
        }

        /// <summary>
        /// Closes each selected session by its GUID and ID, one call per entry. No confirmation is
        /// asked, unlike UnlockItems.
        /// </summary>
        private void TerminateSessions(IInteractive i, List<CurrentActivityInfo> currentActivityInfos)
        {
            foreach (var currentActivityInfo in currentActivityInfos)
            {
                this.sessionService.CloseSessionById(currentActivityInfo.SessionGuid, currentActivityInfo.SessionId);   
            }         
        }

        /// <summary>
        /// Builds one DB script for all selected locks, asks the user to confirm, and executes the
        /// script only on Ok. On Cancel the script is disposed without running.
        /// </summary>
        private void UnlockItems(IInteractive i, List<LockedItemInfo> lockItems)
        {

            using (var query = this.Application.CreateDBScript())
            {
                // The script begins a transaction here and is set to commit on execute, so all
                // queued unlocks are applied together when Execute runs.
                query.AddBeginTransaction();

                var count = lockItems.Count;
                foreach (var oneItem in lockItems)
                {
                    query.AddUnlockItem(oneItem.LockedItemID, oneItem.LockedItemBOID);
                }

                query.AddCommitAllTransactionsOnExecute();


                // The ReplaceTable supplies the LockCount value that the confirmation message text
                // can substitute.
                var ht = new Hashtable();
                // The plural message is chosen only for more than one lock. For example, 3 locks
                // give "RemoveLocksQuestion" with LockCount 3, while 1 lock, or an empty list,
                // gives "RemoveLockQuestion".
                var message = count > 1 ? "RemoveLocksQuestion" : "RemoveLockQuestion";
                ht.Add("LockCount", count);
                var result = i.Ask(new AskInformationInfo<OkCancelResult>()
                {
                    ReplaceTable = ht,
                    Message = message,
                    Title = this.portal.Translation.GetTranslationText("LockedItemInfo.GroupName")
                });

                if (result == OkCancelResult.Ok)
                {
                    query.Execute();
                }
            }
        }

        /// <summary>
        /// Loads the sessions that have not ended, where Session_End is null. The RIGHT JOIN keeps
        /// a session row even when no matching user row exists.
        /// </summary>
        private async Task<ICollection<CurrentActivityInfo>> GetCurrentActivitiesData()
        {
            string sql = @"
                        SELECT Session_User_ID, Session_Start, Session_LastActiveTickDate, Session_Computername, Session_Guid, Session_ID, Session_User_ID
                        FROM tbw2Users 
                        RIGHT JOIN tbw2Sessions ON Session_User_ID = User_ID
                        WHERE Session_End IS NULL
                        ";

            var replacedSql = ReplaceSQL(sql, false, null);

            var queryResult = (await portal.GetTableAsync(replacedSql)).GetTableRows();

            // The item may have closed while the query was awaited. Returning an empty list skips
            // resolving texts and images for a view that is gone.
            if (IsClosed)
            {
                return new List<CurrentActivityInfo>();
            }

            if (queryResult.Any())
            {
                // User texts are fetched in one batch for all rows, and each row then reads its
                // own text from the returned dictionary by user ID.
                var userIds = queryResult.Select(s => Convert.ToInt64(s["Session_User_ID"])).ToList();
                var textDicMedium = businessItemTextService.GetItemsText(userIds, ItemCacheFormat.Medium);

                return queryResult.Select(row =>
                {
                    var userId = Convert.ToInt64(row["Session_User_ID"]);
                    // The row icon comes from the picture key of the user's business object info,
                    // loaded at 16x16.
                    var pictureKey = this.portal.GetItemBusinessObjectInfo(userId).PictureKey;
                    Image typePicture = this.portal.Images.GetImage(pictureKey, new Size(16, 16));

                    return new CurrentActivityInfo()
                    {
                        UniqueID = new ItemUniqueId(userId),
                        User = textDicMedium[userId],
                        Start = Convert.ToDateTime(row["Session_Start"]),
                        LastActive = Convert.ToDateTime(row["Session_LastActiveTickDate"]),
                        ComputerName = row["Session_Computername"].ToString(),
                        SessionGuid = row["Session_Guid"].ToString(),
                        SessionId = Convert.ToInt64(row["Session_ID"].ToString()),
                        SessionUserId = Convert.ToInt64(row["Session_User_ID"].ToString()),
                        TypePicture = typePicture,
                    };
                }).ToList();
            }

            return new List<CurrentActivityInfo>();
        }

        /// <summary>
        /// Loads the locks whose ItemLock_SurviveSessionClose is 0, joined to their session to get
        /// the user, computer and session GUID. The inner join drops any lock whose session GUID
        /// matches no session row.
        /// </summary>
        private async Task<ICollection<LockedItemInfo>> GetLockedItemsData()
        {
            string sql = @"
                        select 
                               ItemLock_Item_ID, 
                               ItemLock_Item_BOID,
                               ItemLock_Date, 
                               ItemLock_InstanceGuid,
                               Session_User_ID,
                               Session_Computername,
                               Session_Guid
                               
                        from tbw2itemslocks 
                        inner join tbw2sessions on session_guid = itemlock_session_guid
                        WHERE ItemLock_SurviveSessionClose = 0
                        ";

            var replacedSql = ReplaceSQL(sql, false, null);

            var queryResult = (await portal.GetTableAsync(replacedSql)).GetTableRows();

            if (IsClosed)
            {
                return new List<LockedItemInfo>();
            }

            if (queryResult.Any())
            {
                var userIds = queryResult.Select(s => Convert.ToInt64(s["Session_User_ID"])).ToList();
                var textDicMedium = businessItemTextService.GetItemsText(userIds, ItemCacheFormat.Medium);
                
                return queryResult.Select(row =>
                {
                    var lockedItemUniqueId = new ItemUniqueId(row.AsInt64("ItemLock_Item_ID"), row.AsInt64("ItemLock_Item_BOID"));
                    // The locked item's BOID selects its business object info, which supplies both
                    // the icon and the security group for the permission check.
                    var boi = this.portal.ConfigurationInfo.BusinessObjectInfos[lockedItemUniqueId.Boid];
                    var recordText = string.Empty;

                    var userId = Convert.ToInt64(row["Session_User_ID"]);

                    var pictureKey = boi.PictureKey;
                    Image typePicture = this.portal.Images.GetImage(pictureKey, new Size(16, 16));

                    // A user without read permission on the locked record sees the translated
                    // "PrivateRecord" text instead of the record's short text, so a lock can be
                    // listed without revealing the record.
                    if (!this.Portal.User.HasPermission(boi.SecurityGroupGUID, ItemPermission.Read, boi, lockedItemUniqueId.Id))
                    {
                        recordText = this.portal.Translation.GetTranslationText("PrivateRecord");
                    }
                    else
                    {
                        recordText = this.businessItemTextService.GetText(lockedItemUniqueId.Id, ItemCacheFormat.Short);
                    }

                    return new LockedItemInfo()
                    {
                        LockedItemID = lockedItemUniqueId.Id,
                        LockedItemBOID = lockedItemUniqueId.Boid,
                        Record = recordText,

                        User = textDicMedium[userId],
                        UserId = userId,
                        Date = Convert.ToDateTime(row["ItemLock_Date"]),
                        ComputerName = row["Session_Computername"].ToString(),
                        InctanceGUID = Guid.Parse(row["ItemLock_InstanceGuid"].ToString()),
                        SessionGuid = row["Session_Guid"].ToString(),
                        TypePicture = typePicture,

                    };


                }).ToList();
            }

            return new List<LockedItemInfo>();
        }

        /// <summary>
        /// Loads the documents that are locked by a user and not in the recycle bin. IsClosed is
        /// checked both before and after the query, so nothing is loaded or mapped for a closed
        /// item.
        /// </summary>
        private async Task<ICollection<CheckedOutDocsInfo>> GetCheckedOutDocsData()
        {
            if (IsClosed)
            {
                return new List<CheckedOutDocsInfo>();
            }

            // The display name joins the document name and type. For attachment documents, the
            // subquery picks the ID of one linked item, and AttachmentOf_ID stays null for other
            // documents.
            var sql = @"SELECT Document_ID, Document_BOID, Document_Lock_User_ID, Document_Lock_Date, Document_Lock_Computer, Document_Size
, CONCAT(Document_Name,Document_Type) AS Document_DisplayName
, (SELECT TOP 1  DocumentLink_Item_ID FROM terpDocumentsLinks WHERE DocumentLink_Document_ID = Document_ID AND Document_IsAttachment = 1) AS AttachmentOf_ID
FROM terpDocuments
WHERE Document_Lock_User_ID IS NOT NULL AND Document_RecycleBin = 0";

            var queryResult = (await portal.GetTableAsync(sql)).GetTableRows();

            if (IsClosed)
            {
                return new List<CheckedOutDocsInfo>();
            }

            if (queryResult.Any())
            {
                // Lock-user IDs and attachment item IDs go into one batch, so a single text call
                // covers both the LockedBy and the AttachmentOf columns.
                var userIds = queryResult.SelectMany(r => new[]{ r.AsInt64("Document_Lock_User_ID"), r.AsInt64("AttachmentOf_ID")}).ToList();
                var textDicMedium = businessItemTextService.GetItemsText(userIds, ItemCacheFormat.Medium);
                
                return queryResult.Select(row =>
                {
                    var userId = Convert.ToInt64(row["Document_Lock_User_ID"]);
                    var linkedItemId = Convert.ToInt64(row["AttachmentOf_ID"]);

                    return new CheckedOutDocsInfo()
                    {
                        Type = this.portal.Cache.GetItemTextShort(row.AsInt64("Document_BOID")),
                        DocumentName = row["Document_DisplayName"].ToString(),
                        LockedBy = textDicMedium[userId],
                        LockedByUserId = userId,
                        LockedSince = row.AsDateTime("Document_Lock_Date"),
                        LockedOn = row["Document_Lock_Computer"].ToString(),
                        AttachmentOf = textDicMedium.ContainsKey(linkedItemId) ? textDicMedium[linkedItemId] : string.Empty,
                        Size = row["Document_Size"].ToString()
                    };
                }).ToList();
            }

            return new List<CheckedOutDocsInfo>();           
            
        }

        /// <summary>
        /// Removes the same three handlers that GetView added, so a disposed item no longer reacts
        /// to lock or server events.
        /// </summary>
        protected override void OnDispose()
        {
            this.Application.ItemLocked -= ItemLockProcessing;
            this.Application.ItemUnlocked -= ItemLockProcessing;
            this.portal.ServerEvent -= Portal_ServerEvent;

            base.OnDispose();
        }

        /// <summary>
        /// Counts sessions per user and end date for sessions that ended in the last 7 days or are
        /// still open. The double cast strips the time of day, and open sessions have no end date,
        /// so they fall into one group per user with a null date. For example, a user with two
        /// sessions ended yesterday and one open session gets two rows: yesterday with count 2, and
        /// a null date with count 1.
        /// </summary>
        private async Task<ICollection<SessionInfo>> GetSessionsData()
        {
            string sql = @" 
                        SELECT Session_User_ID, cast(cast(Session_End as date) as datetime) AS Session_Date, COUNT(Session_User_ID) AS SessionCount 
                        FROM tbw2Sessions
                        WHERE Session_End IS NULL OR Session_End >= dateadd(day,-7,getdate())
                        Group by Session_User_ID, cast(Session_End as date)
                        ";

            var replacedSql = ReplaceSQL(sql, false, null);

            var queryResult = (await portal.GetTableAsync(replacedSql)).GetTableRows();

            if (IsClosed)
            {
                return new List<SessionInfo>();
            }

            if (queryResult.Any())
            {
                var userIds = queryResult.Select(s => Convert.ToInt64(s["Session_User_ID"])).ToList();
                var textDicMedium = businessItemTextService.GetItemsText(userIds, ItemCacheFormat.Medium);
                return queryResult.Select(row =>
                {
                    // A date that converts to default(DateTime) is mapped to a null Date below, so
                    // the group without an end date shows an empty date rather than the minimum
                    // date.
                    var dateTimeFormat = Convert.ToDateTime(row["Session_Date"]);
                    var userId = Convert.ToInt64(row["Session_User_ID"]);
                    // The user's BOID supplies both the Type text and the icon, through its cached
                    // picture name.
                    var userBoid = this.portal.GetItemBOID(userId);

                    return new SessionInfo()
                    {
                        Date = dateTimeFormat == default(DateTime) ? default(DateTime?) : dateTimeFormat,
                        User = textDicMedium[userId],
                        UserId = userId,
                        Type = this.businessItemTextService.GetText(userBoid, ItemCacheFormat.Medium),
                        Count = Convert.ToInt32(row["SessionCount"].ToString()),
                        TypePicture = this.portal.Images.GetImage(this.portal.Cache.GetItemTextPictureName(userBoid), new Size(16, 16)),
                    };
                }).ToList();
            }

            return new List<SessionInfo>();
        }

        /// <summary>
        /// Opens the item with the given ID and shows it. The await of Task.CompletedTask only
        /// satisfies the async signature the view expects for OpenItemAction.
        /// </summary>
        public async Task OpenItem(long id)
        {
            this.portal.OpenItem(id).Show();
            await Task.CompletedTask;
        }
    }
}
