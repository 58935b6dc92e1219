/*
 * Shows tasks and telephone calls as a kanban board with one column per active task status.
 * OnCreate caches the portal. OnLayout then builds a MyKanbanViewInfo that holds images,
 * translated captions and callbacks, resolves the view from the container and initializes it. The
 * view calls back into this class. LoadKanbanGroups supplies the status columns. GetViewData runs
 * one query that keeps a limited number of rows per status, and ProcessKanbanData maps those rows
 * to cards. Open, create, status-change, permission and action callbacks work through the portal.
 * Server create, update and delete events for tasks or calls refresh the view data.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.BusinessObjects.ObjectActions;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using OblaTec.BusinessSuite;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Common;
using Nortavex.Controls;
using Nortavex.Controls.Activities;
using Nortavex.Controls.Explorer.DesktopItemViews.Organizer;
using Nortavex.Controls.Preview.Activity;
using Nortavex.ObjectModel;
using Nortavex.Utils;
using TranslationCacheExtensions = Nortavex.BW2Client.Extensions.TranslationCacheExtensions;

namespace Nortavex.Business.Preview.Activity.PortalTask
{

    /// <summary>
    /// Class to implement view with kanban  
    /// </summary>
    public class KanbanTasksOverviewItem : BusinessSuiteBase, IFilterableBusinessItem
    {
        /// <summary>
        /// Null until OnLayout runs; Application_ItemFiredEvent dereferences it when a server event
        /// arrives.
        /// </summary>
        private MyKanbanViewInfo kanbanViewInfo;
        /// <summary>
        /// Per-status row limit given to each group; the SQL compares against this value plus one,
        /// so 100 lets up to 101 rows per status through.
        /// </summary>
        private const int showInGroupRowCoutByDefault = 100;

        /// <summary>
        /// Cached in OnCreate; OnLayout and every callback read it, so OnCreate must run before
        /// them.
        /// </summary>
        private Portal portal;

        #region IFilterableBusinessItem implementation

        /// <inheritdoc />
        public string GetIDColumn( Control control )
        {
            // Activity_ID is the key column the host filter uses to identify rows.
            return Constants.Activities.Fields.Activity_ID;
        }

        /// <inheritdoc />
        public string GetFilterKeys( Control control )
        {
            return "Relate:TaskBOID;Relate:DateStart;Relate:TaskStatusID;Activity_ID;Relate:ActivityActive";
        }

        /// <inheritdoc />
        public string GetFilterWizardConfigurationKey( Control control )
        {
            return string.Empty;
        }

        /// <inheritdoc />
        public bool IsMatching( Control control, string key )
        {
            // Only an empty key counts as a match.
            return key.IsEmpty();
        }
        #endregion

        protected IMyTasksKanbanView View { get; private set; }

        protected override void OnCreate()
        {
            base.OnCreate();
            // Taken after base.OnCreate so that the base class has set Portal first.
            portal = this.Portal;

        }

        protected override void OnLayout()
        {
            base.OnLayout();
            // The base layout can close the item; in that case no view is built.
            if ( IsClosed ) return;
            // Every callback passed here is invoked by the view, so the kanban UI reaches data and
            // items only through these delegates.
            kanbanViewInfo = new MyKanbanViewInfo()
            {
                ActivitiesImage = portal.Images.GetImage(
                    "ClbActivities",
                    new System.Drawing.Size( 16, 16 ),
                    default( ImageCache.MatchingRule ) ),
                ComentedImage = portal.Images.GetImage(
                    "left",
                    new System.Drawing.Size( 16, 16 ),
                    default( ImageCache.MatchingRule ) ),
                AttachmentImage = portal.Images.GetImage(
                    "ClbDocumentsAttachment",
                    new System.Drawing.Size( 16, 16 ),
                    default( ImageCache.MatchingRule ) ),
                ItemClickFunc = OpenItemAction,
                ItemStatusChangeFunc = ChangeItemStatus,
                GetViewData = GetViewData,
                CallGuid = Constants.Activities.Objects.TelephoneCall.Guid,
                TaskGuid = Constants.Activities.Objects.Task.Guid,
                CardsManyText = " " +
                                portal.Translation.GetTranslationText(
                                    "MyTasks.CardsManyTextCaption" ),
                CardsOneText = " " +
                               portal.Translation.GetTranslationText( "MyTasks.CardsOneTextCaption" ),
                ColumnCaptionForEnd = portal.Translation.GetTranslationText( "End" ),
                ColumnCaptionForSubject = portal.Translation.GetTranslationText( "Subject" ),
                ColumnCaptionForStart = portal.Translation.GetTranslationText( "Start" ),
                ShowMoreButtonCaption = portal.Translation.GetTranslationText( "ShowMoreCaption" ),
                CheckPermissionsByItemUniqueIdFunc = CheckPermissionsByItemUniqueId,
                ControlName = "ActivityKanbanView",
                Host = this.Host,
                CreateAndShowItemFunc = CreateAndShowItem,
                CreateAndGetItemFunc = CreateAndGetItem,
                OpenItemFunc = OpenActivity,
                GetKanbanGroupsFunc = LoadKanbanGroups,
                IsSolutionDeveloperFunc = CheckIsSolutionDeveloper,
                GetActionsObjectInfoFunc = GetActionsObjectInfo,
                BusinessObjectInfoExistsFunc = CheckBusinessObjectInfoExists,
                BusinessObjectInfoGroupExistsFunc = CheckBusinessObjectGroupInfoExists,
                GetBusinessObjectInfoFunc = GetBusinessObjectInfo,
                GetBusinessGroupObjectInfoFunc = GetBusinessGroupObjectInfo,
                UserHasPermissionFunc = CheckUserHasPermission,
                InvokeAction = InvokeAction,
            };
            // The view is created on each layout; GetMenuProvider returns null before the first
            // layout.
            View = ContainerFactory.GetItem<IMyTasksKanbanView>();
            View.Init( kanbanViewInfo );
        }

        protected override void OnServerEventItemCreated( long ItemID, BusinessObjectInfo boi )
        {
            base.OnServerEventItemCreated( ItemID, boi );
            // All three server events go through the same type check, so only task and call
            // changes refresh the board.
            Application_ItemFiredEvent( ItemID, boi );
        }

        protected override void OnServerEventItemUpdated( long ItemID, BusinessObjectInfo boi )
        {
            base.OnServerEventItemUpdated( ItemID, boi );
            Application_ItemFiredEvent( ItemID, boi );
        }

        protected override void OnServerEventItemDeleted( long ItemID, BusinessObjectInfo boi )
        {
            base.OnServerEventItemDeleted( ItemID, boi );
            Application_ItemFiredEvent( ItemID, boi );
        }

        private bool CheckUserHasPermission( IInteractive i, string securityGroup, ItemPermission permission,
            BusinessObjectInfo boi )
        {
            return portal.User.HasPermission( securityGroup, permission, boi );
        }

        /// <summary>
        /// Behaves the same as OpenItemAction; the item opens in normal mode and is shown.
        /// </summary>
        private async Task OpenActivity( IInteractive i, ItemUniqueId itemUID )
        {
            this.OpenItem( itemUID.Id, itemUID.Boid, BusinessItem.OpenStyle.Normal ).Show();
            await Task.CompletedTask;
        }

        public override IMenuProvider GetMenuProvider()
        {
            return View;
        }

        private BusinessObjectInfo GetBusinessObjectInfo( IInteractive i, string guid )
        {
            // Looks up by GUID through the indexer; the Exists callbacks below let the view check
            // first.
            return this.Application.Portal.ConfigurationInfo.BusinessObjectInfos[guid];
        }

        private BusinessObjectGroupInfo GetBusinessGroupObjectInfo( IInteractive i, string guid )
        {
            return this.Application.Portal.ConfigurationInfo.BusinessObjectGroupInfos[guid];
        }

        private Task<bool> CheckBusinessObjectInfoExists( IInteractive i, string guid )
        {
            return Task.FromResult(
                this.Application.Portal.ConfigurationInfo.BusinessObjectInfos.Exists( guid ) );
        }

        private Task<bool> CheckBusinessObjectGroupInfoExists( IInteractive i, string guid )
        {
            return Task.FromResult(
                this.Application.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists( guid ) );
        }

        private Task<bool> CheckIsSolutionDeveloper( IInteractive i, string solutionGUID )
        {
            // The solution GUID is ignored; the answer depends only on the current user.
            return Task.FromResult( Portal.User.IsSolutionDeveloper );
        }

        private Nortavex.Controls.ActionsObjectInfo GetActionsObjectInfo( IInteractive i, ItemUniqueId itemUID )
        {
            // Builds the object info from the item's GUID and attaches the item id for the view's
            // action menu.
            return new ActionsObjectInfo
            {
                BusinessObjectInfo = portal.ConfigurationInfo.BusinessObjectInfos[
                    itemUID.Guid],
                ItemId = itemUID.Id
            };
        }

        private async Task<BusinessItem> CreateAndGetItem( IInteractive i, string objectGuid )
        {
            // Creates the item without showing it, unlike CreateAndShowItem.
            return await Task.FromResult( base.CreateItem( objectGuid ) );
        }

        private Task CreateAndShowItem( IInteractive i, string objectGuid )
        {
            var item = this.CreateItem( objectGuid );
            item.Show();
            return Task.FromResult( true );
        }

        private void Application_ItemFiredEvent( long ItemID, BusinessObjectInfo boi )
        {
            if ( boi.ID == Constants.Activities.Objects.Task.Id ||
                 boi.ID == Constants.Activities.Objects.TelephoneCall.Id )
            {
                // Reloads all board data rather than updating the single card.
                kanbanViewInfo.RefreshData();
            }
        }

        /// <summary>
        /// Returns null when the item may be edited, otherwise a reason key. Permission is checked
        /// before the lock, so an item that is both locked and not writable reports "No Write
        /// Permission".
        /// </summary>
        private string CheckPermissionsByItemUniqueId( IInteractive i , ItemUniqueId itemUID)
        {
            CheckItemResult checkItemResult = new CheckItemResult();
            var itemInfo = portal.ConfigurationInfo.BusinessObjectInfos[itemUID.Boid];

            // Checks Modify permission for this specific item id within the object's security
            // group.
            checkItemResult.HasPermission = portal.User.HasPermission(itemInfo.SecurityGroupGUID, ItemPermission.Modify, itemInfo, itemUID.Id);
            checkItemResult.IsLocked = portal.IsLocked(itemUID.Id);
            if (!checkItemResult.HasPermission)
                return "No Write Permission";
            else if (checkItemResult.IsLocked)
                return "ItemIsLocked";
            return null;
        }

        /// <summary>
        /// Turns each query row into a card in query order, which is start-date order.
        /// </summary>
        private List<MyKanbanActivityItemInfo> ProcessKanbanData(List<ITableRow> tableRows)
        {
            var list = new List<MyKanbanActivityItemInfo>();
            foreach ( var row in tableRows )
            {
                var boid = Convert.ToInt64(row["Activity_BOID"] );
                var guid = portal.GetItemGUIDbyID(boid);
                // DateTime.MinValue is treated as no end date, so End becomes null.
                var dateEnd = Convert.ToDateTime( row["Activity_DateEnd"] );
                var statusId = Convert.ToInt64( row["Activity_Status_Dimension_ID"] );
                // Every card gets the same employee image; the assignee differs only by name.
                var image = base.Portal.Images.GetImage(
                    "AdmEmployee",
                    new System.Drawing.Size( 16, 16 ),
                    default( ImageCache.MatchingRule ) );
                var statusText = portal.Cache.GetItemTextMedium( statusId );

                var assignedToName = portal.Cache.GetItemTextMedium( Convert.ToInt64( row["Activity_AssignedTo_Personnel_ID"] ) );


                list.Add( new MyKanbanActivityItemInfo()
                {
                    ItemId = new ItemUniqueId ( Convert.ToInt64(row[Constants.Activities.Fields.Activity_ID]) , boid ,guid) ,
                    Subject = row["Activity_Subject"]?.ToString( ),
                    Start = Convert.ToDateTime( row["Activity_DateStart"] ),
                    End = dateEnd == DateTime.MinValue ? ( DateTime? ) null : dateEnd,
                    StatusId = statusId,
                    Status = statusText,
                    HasActivity = Convert.ToInt32( row["HasActivities"] ) > 0,
                    HasAttachments =
                        Convert.ToInt32( row["Activity_ItemAttachmentCount"] ) > 0,
                    HasComments = Convert.ToInt32( row["HasComments"] ) > 0,
                    Remarks = row["Activity_PreviewRemarks"]?.ToString( ),
                    UserAvatar = image,
                    UserName = assignedToName
                } );
            }

            return list;
        }

        /// <summary>
        /// Obtaining view data for kanban view.
        /// </summary>
        private async Task<List<MyKanbanActivityItemInfo>> GetViewData(IInteractive interactive,
            List<KanbanGroupInfo> kanbanGroupInfos,
            string searchText = "", string hostFilterSQL = "" )
        {
            // Skips the query when the item was closed before the view asked for data.
            if ( IsClosed )
            {
                return Enumerable.Empty<MyKanbanActivityItemInfo>().ToList();
            }

            // TOP 1 WITH TIES keeps every row that ties with the first by the ORDER BY that
            // GenerateSQLCaseConditionFromKanbanItems appends. Rows ranked 0 there are the first
            // ShowInGroupItems + 1 rows of a shown status by start date, so with the default limit
            // the query returns up to 101 cards per status. The two subqueries count comments and
            // child activities that are not in the recycle bin.
            string cteSql = @"
                        Select top 1 with ties
                            Activity_ID,
                            Activity_BOID,
                            Activity_Subject,
                            Activity_DateStart,
                            Activity_DateEnd,
                            Activity_Status_Dimension_ID,
                            Activity_ItemAttachmentCount,
                            Activity_AssignedTo_Personnel_ID,
                            Activity_PreviewRemarks,
                            (select count(Comment_ID) from terpComments where Comment_Item_ID = Activity_ID and Comment_RecycleBin = 0) as HasComments,
							(Select count(act.Activity_ID) 
							from terpActivities act
							where act.Activity_RecycleBin = 0 and act.Activity_Item_ID = main.Activity_ID) as HasActivities

                        FROM terpActivities main                       
                        ";

            // Limits rows to task and telephone-call BOIDs that are not in the recycle bin. The
            // doubled braces escape string.Format, so the SQL keeps the template token in single
            // braces when it goes through ReplaceSQL.
            var joinSql = string.Format( @" WHERE 
                         
                        Activity_BOID IN({0}, {1}) AND
                        [{{SQLTemplate.Activities.WhereHidePrivate}}] AND
                        Activity_RecycleBin = 0
                        ", Constants.Activities.Objects.Task.Id, Constants.Activities.Objects.TelephoneCall.Id );

            // The host filter is appended as one more AND condition on the same WHERE clause.
            var filterSQL = string.IsNullOrEmpty( hostFilterSQL ) ? "" : " AND " + hostFilterSQL;
            var caseCondition = GenerateSQLCaseConditionFromKanbanItems( kanbanGroupInfos );

            // With no groups there is no ORDER BY for TOP WITH TIES, so the method returns an
            // empty list without querying.
            if ( string.IsNullOrEmpty( caseCondition ) )
                return new List<MyKanbanActivityItemInfo>();

            // The order of the parts matters: WHERE, then the host filter, then the ranking ORDER
            // BY inside the derived table. The outer ORDER BY then sorts the kept rows by start
            // date.
            var sql = "Select * from (" + cteSql + " " + joinSql + " " + filterSQL + " " + caseCondition + ") a Order by a.Activity_DateStart";
            // The operation name is the key used to read the result back from dbRes.
            Dictionary<string, string> opName_to_sql = new Dictionary<string, string>
            {
                {
                    "finalDataSQL",
                    this.ReplaceSQL(
                        sql,
                        false
                    )
                },
            };

            var dbRes = await portal.GetTableRowsAsync( opName_to_sql );
            // The item can close while the query is awaited, so closure is checked again before
            // mapping rows.
            if ( IsClosed )
            {
                return new List<MyKanbanActivityItemInfo>();
            }

            var data = dbRes["finalDataSQL"].ToList();

            return ProcessKanbanData( data );
        }

        /// <summary>
        /// Генерира caseConditions за обогатяване на дата
        /// </summary>
        private string GenerateSQLCaseConditionFromKanbanItems( List<KanbanGroupInfo> kanbanGroupInfos )
        {
            // An empty list returns null, which GetViewData treats as nothing to show.
            if ( !kanbanGroupInfos.Any( ) )
            {
                return null;
            }

            // Adds one WHEN per group. A row is ranked 0 only if its status matches a group and
            // its row number within that status is within the limit. Rows of statuses without a
            // group always fall to ELSE 1.
            string caseCondition = " Order by case ";
            foreach ( var item in kanbanGroupInfos )
            {
                caseCondition += $@"	
                    when row_number() 	
	                over (partition by Activity_Status_Dimension_ID order by Activity_DateStart) <= {item.ShowInGroupItems + 1} AND Activity_Status_Dimension_ID = {item.StatusId}
	                then 0	";
            }

            caseCondition += @"	
                else 1	
	            end";

            return caseCondition;
        }

        private async Task OpenItemAction( IInteractive interactive, ItemUniqueId itemUID )
        {
            this.OpenItem( itemUID.Id, itemUID.Boid, BusinessItem.OpenStyle.Normal ).Show();
            await Task.CompletedTask;
        }

        /// <summary>
        /// Opens the item for writing, sets the new status and saves. If saving throws before the
        /// item closes, the finally block closes it so it does not stay open for write.
        /// </summary>
        private async Task ChangeItemStatus( IInteractive interactive, ItemUniqueId itemUID, long statusValue )
        {
            BusinessItem item = null;
            try
            {
                item = this.OpenItem( itemUID.Id, itemUID.Boid, BusinessItem.OpenStyle.OpenForWrite );
                item.Properties["Activity_Status_Dimension_ID"].Value = statusValue;
                item.SaveAndClose( );
            }
            finally
            {
                if ( item != null && !item.IsClosed )
                {
                    item.Close( );
                }
            }
            await Task.CompletedTask;
        }

        private async Task<IEnumerable<KanbanGroupInfo>> LoadKanbanGroups( IInteractive i )
        {
            if ( IsClosed )
            {
                return new List<KanbanGroupInfo>();
            }

            // Groups are the active TaskStatus dimension values. Each group's short text must
            // parse as an integer, otherwise int.Parse throws. For example, short texts "2" and
            // "1" put the status with "1" first.
            return ( from id in BusinessItem.DimensionDataProvider.GetActiveDimensionIds(
                    Constants.Activities.Objects.TaskStatus.Id )
                select new KanbanGroupInfo
                {
                    StatusId = id,
                    StatusName = portal.Cache.GetItemTextMedium( id ),
                    ShowInGroupItems = showInGroupRowCoutByDefault,
                    Order = int.Parse( portal.Cache.GetItemTextShort( id ) )
                } ).OrderBy( o => o.Order )
                .ToList( );
        }

        /// <summary>
        /// Opens the item, runs the named action and saves if the action left changes. The item is
        /// closed afterwards whether or not this succeeds.
        /// </summary>
        private Task InvokeAction( IInteractive i, string key, long id, ActionCallerInfo actionCallerInfo )
        {
            BusinessItem businessItem = null;
            try
            {
                BusinessObjectInfo relatedItemInfo = null;
                // A related BOID of 0 means there is no related item, so null is passed to
                // OpenItem.
                if ( actionCallerInfo.RelatedItemBOID != 0L )
                {
                    relatedItemInfo = portal.ConfigurationInfo.BusinessObjectInfos[
                        actionCallerInfo.RelatedItemBOID];
                }

                businessItem = portal.OpenItem( id,
                    BusinessItem.OpenStyle.Normal,
                    relatedItemInfo );
                if ( businessItem == null )
                    return Task.CompletedTask;

                if ( businessItem.Actions.Exists( key ) )
                {
                    var action = businessItem.Actions[key];
                    // A null action gives null rather than false, so it skips the checks. For an
                    // action that is not executable, a lock is reported before read-only. If
                    // neither applies, execution continues and the action is still invoked.
                    if ( action?.IsExecutable() == false )
                    {
                        if ( businessItem.Locked )
                        {
                            throw new BW2SecurityException( "ItemLocked" );
                        }

                        if ( businessItem.ReadOnly )
                        {
                            throw new BW2SecurityException( "ItemReadOnly" );
                        }
                    }
                }

                businessItem.ActionCallerInfo = actionCallerInfo;
                if ( !businessItem.Actions.Exists( key ) )
                    return Task.CompletedTask;

                businessItem.Actions[key].Invoke();
                // Saves only when the action changed the item.
                if ( businessItem.NeedsSave( ) )
                {
                    businessItem.Save( );
                }
            }
            finally
            {
                // Errors from Close are swallowed, so they cannot replace an exception thrown
                // inside the try block.
                try
                {
                    if ( businessItem != null )
                    {
                        businessItem.Close( );
                    }
                }
                catch
                {
                    // Ignored.
                }
            }

            return Task.CompletedTask;
        }
    }
}
