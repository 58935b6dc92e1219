/*
 * Drives a document explorer view: it builds paged SQL for documents, turns the rows into
 * DocumentItemInfo entries, and handles the view's requests to open, delete, upload, move and run
 * actions on documents. OnCreate resolves the portal, context and autoupdate controller, and
 * OnLayout then creates the view and wires autoupdate to GetDataRow, so OnCreate must run first.
 * GetViewData keeps its last unpaged query in GetDataSQL, and GetDataRow reuses that query to
 * reload a single row. The selected item and the selected folder are shared state that permission
 * checks, deletion, folder filtering and uploads all read.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using OblaTec.BusinessSuite;
using Application = OblaTec.BW2Browser.Application;
using Nortavex.BW2Client.Extensions;
using Nortavex.BW2Client.Extensions.Grid;
using Nortavex.ObjectModel;
using Nortavex.Business.Common.Explorer;
using Nortavex.Business.CRM.Documents;
using Nortavex.Controls;
using Nortavex.Controls.CRM.Documents;
using Nortavex.Controls.Explorer;
using Nortavex.Utils;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Text;
using System.Threading.Tasks;
using static OblaTec.BW2Browser.BusinessObjects.ObjectActions;


namespace Nortavex.Business.Preview.CRM.Documents
{
    public class DocumentExplorerOverviewitem : BusinessSuiteBase, IFilterableBusinessItem, IDocumentExplorerViewController, INavigationItemFoldersController
    {
        /// <summary>
        /// Clipboard format names set on the data object built in GetPortalDocumentDataObject; the
        /// first three are standard Windows shell format names used when dragging virtual files.
        /// </summary>
        const string CFSTR_PERFORMEDDROPEFFECT = "Performed DropEffect";

        const string CFSTR_FILEDESCRIPTORW = "FileGroupDescriptorW";

        const string CFSTR_FILECONTENTS = "FileContents";

        const string CFSTR_PORTALDOCDATAOBJECT = "PortalDocumentDataObject";

        /// <summary>
        /// Key under which LoadSettings and SaveUserSettings read and write the serialized explorer
        /// settings.
        /// </summary>
        readonly string DocumentExplorerSettingsKey = "DocumentExplorer_UserSettings";

        /// <summary>
        /// Action name for which InvokeAction leaves the opened business item open instead of
        /// closing it in its finally block.
        /// </summary>
        readonly string documentShowPropertyActionName = "show";

        /// <summary>
        /// Object GUID passed to CreateItem when ShowDocumentWizard opens a new item.
        /// </summary>
        string DocumentWizardGUID = "54e99391-d01e-4239-8480-abe8595a1a6d";

        /// <summary>
        /// Read and written under lockSelectedItem by the SelectedItem property;
        /// SelectedItemChanged assigns it directly.
        /// </summary>
        ItemUniqueId selectedItemUId =new ItemUniqueId(0);

        object lockSelectedItem =new object();

        IItemAutoupdateController autoupdateController;

        /// <summary>
        /// Last placeholder-resolved, unpaged query from GetViewData; it stays null until
        /// GetViewData has run once.
        /// </summary>
        string GetDataSQL;

        DocumentExplorerViewInfo documentViewInfo;

        AnyWindowsFilterableControl hostControl;

        Portal portal;

        IInteractiveContext context;

        NavigationControlInfo navigationControlInfo;

        /// <summary>
        /// Page size for GetViewData; CurrentDataRowsCount holds how many rows the current page
        /// skips.
        /// </summary>
        int BatchRowsCount= 200;
        int CurrentDataRowsCount;

        public string GetIDColumn(Control control)
        {
            return "Document_ID";
        }

        /// <summary>
        /// Each key is terminated by a semicolon, including the last one.
        /// </summary>
        public string GetFilterKeys(Control control)
        {
            return "RELATE:DocumentCheckedOut;RELATE:DocumentInWorkflow;"
                + "Document_ID;";
        }


        public string GetFilterWizardConfigurationKey(Control control)
        {
            return String.Empty;
        }

        /// <summary>
        /// Only an empty key matches; any non-empty key returns false.
        /// </summary>
        public bool IsMatching(Control control, string key)
        {
            return key.IsEmpty();
        }

        /// <summary>
        /// Assigned in OnLayout, so it is null until layout has run on an open item.
        /// </summary>
        protected IDocumentExplorerView View { get; private set; }

        /// <summary>
        /// Access is serialized through lockSelectedItem so reads and writes from different threads
        /// see a whole value.
        /// </summary>
        public ItemUniqueId SelectedItem
        {
            get {
                lock (lockSelectedItem)
                {
                    return selectedItemUId;
                }
            }
            set {
                lock (lockSelectedItem)
                {
                    // Assigning the current value returns early without changing anything.
                    if (selectedItemUId == value)
                    {
                        return;
                    }

                    selectedItemUId = value;
                }


            }
        }

        /// <summary>
        /// Zero means no folder is selected, which GetViewData and AddFoldersObjects treat as the
        /// root level.
        /// </summary>
        long selectedFolder { get; set; }

        /// <summary>
        /// Resolves the services that OnLayout and the data methods use later; autoupdateController
        /// must exist before OnLayout calls Init on it.
        /// </summary>
        protected override void OnCreate()
        {
            base.OnCreate();
            
            portal = Portal;
            context = ContainerFactory.GetItem<IInteractiveContext>();

            autoupdateController = ContainerFactory.GetItem<IItemAutoupdateController>();
        }

        protected override void OnLayout()
        {
            base.OnLayout();
            // A closed item builds nothing here, so View and documentViewInfo stay null.
            if (IsClosed) return;

            // Takes the first filterable control on the host; hostControl is null if the host has
            // none.
            hostControl = Host.GetControls().OfType<AnyWindowsFilterableControl>().FirstOrDefault();

            // The settings come from LoadSettings, which falls back to a Large view style when
            // none are stored.
            documentViewInfo = new DocumentExplorerViewInfo()
            {
                ControlName = "DocumentExplorerView",
                hostControl = hostControl,
                documentExplorerViewController = this,
                BreadRootImage = Portal.Images.GetImage("folder", new Size(16, 16), ImageCache.MatchingRule.Exact),
                StylesRibbonPageText = Portal.Translation.GetTranslationText("Styles"),
                StylesRibbonGroupText = Portal.Translation.GetTranslationText("Modes"),
                DocumentExplorerSettings = LoadSettings()
            };

            View = ContainerFactory.GetItem<IDocumentExplorerView>();
            // navigationControlInfo is read here, so SetNavModel must be called before layout for
            // the view to receive it.
            View.Init(documentViewInfo, navigationControlInfo);
            // The controller gets GetDataRow as its row loader before the view is handed the
            // controller.
            autoupdateController.Init(GetDataRow, string.Empty);
            View.InitAutoupdate(autoupdateController);
        }





        /// <summary>
        /// Appends an ID condition to the unpaged query, e.g. for id 42 the text ends with "AND
        /// Document_ID = 42", so the row is found whether or not its page is loaded.
        /// </summary>
        private async Task<DataRow> GetDataRow(long id)
        {
            StringBuilder NewGetDataSQL = new StringBuilder();
            NewGetDataSQL.AppendLine(string.Format(@"{0}
                                AND Document_ID = {1}", GetDataSQL, id));
            string sql = portal.ReplaceSQL(NewGetDataSQL.ToString());
            Dictionary<string, string> sqlData = new Dictionary<string, string>() {

                { "sql" ,sql}

            };
            // Reads the first returned table; SingleOrDefault yields null when no row matches and
            // throws if more than one does.
            return (await portal.GetTablesAsync(sqlData)).First()
                .Value.GetDataTable().Select().SingleOrDefault();

        }



        /// <summary>
        /// Forwards to InvokeAction, which takes the action name before the ID.
        /// </summary>
        async Task DoAction(IInteractive interactive, long id, string actionName, ActionCallerInfo actionCallerInfo, bool invokingMultiple = false)
        {



            await InvokeAction(interactive, actionName, id, actionCallerInfo);
        }



        /// <summary>
        /// Fills a menu with object actions, first letting handlers on the host container supply
        /// them through a GetObjectActions event.
        /// </summary>
        public void AddObjectActions(ActionsObjectInfo actionsObjectInfo, MenuItem mi)
        
        
        {
            bool processingIsDone = false;
            GetObjectActions getObjects = new GetObjectActions
            {
                ItemId = actionsObjectInfo.ItemId
            };

            hostControl.Container.RaiseControlEvent(hostControl, getObjects);
            // A handler that marks the event handled decides the actions, and SuppessActions lets
            // it leave the menu empty.
            if (getObjects.Handled)
            {
                if (!getObjects.SuppessActions)
                {
                    // A null Items collection from the handler is replaced by an empty table.
                    ObjectActions.AddObjectActions(hostControl.Container.BusinessItem, actionsObjectInfo.BusinessObjectInfo, actionsObjectInfo.ItemId, mi, getObjects.Items ?? new Hashtable(), new ObjectActionsRequestContext(false, false, false), this);
                }

                processingIsDone = true;
            }

            if (processingIsDone)
            {
                return;
            }

            BusinessItem businessItem = null;

            // Fallback path: the item is opened only to read its actions and is closed in finally;
            // any exception is swallowed, so the menu is built without those entries.
            try
            {
                businessItem = hostControl.Container.BusinessItem.OpenItem(actionsObjectInfo.ItemId, BusinessItem.OpenStyle.Normal);

                ObjectActions.AddObjectActions(businessItem, actionsObjectInfo.BusinessObjectInfo, actionsObjectInfo.ItemId, mi, new Hashtable(), new ObjectActionsRequestContext(false, false, false), this);
            }
            catch
            {
            }
            finally
            {
                if (businessItem is not null)
                {
                    businessItem.Close();
                }
            }
        }




        public async Task InvokeMenuAction(IInteractive interactive, string name, ItemUniqueId selectedItemId)
        {
            // The default ID means nothing is selected, so no action runs and ActionDone is not
            // raised.
            if (selectedItemId == default)
            {
                return;
            }
            ActionCallerInfo aci = new ActionCallerInfo
            {
                ActionName = name,
                CallingObject = this
            };
            // The related item is recorded as the ID plus the BOID resolved from its GUID;
            // InvokeAction uses that BOID to pick the BusinessObjectInfo for opening.
            aci.SetRelatedItem(selectedItemId.Id, hostControl.Container.ControlDataProvider.Portal.GetItemIDbyGUID(selectedItemId.Guid));

            await DoAction(interactive, selectedItemId.Id, name, aci);

        
            // Raised after the awaited action completes, including when InvokeAction returns
            // early, but not if it throws.
            aci.RaiseActionDone();
        }

        public void ClearSelectedFolder()
        {
            selectedFolder = 0;
        }

        public void SelectedItemChanged(DocumentItemInfo selectedItem)
        {
            selectedItemUId = selectedItem.ItemId;
        }

        /// <summary>
        /// Stores the folder, with zero meaning the root, and asks the view info to refresh its
        /// data.
        /// </summary>
        public void SetFolderFilter(long folderId)
        {
            if (folderId == 0)
                selectedFolder = 0;
             else selectedFolder = folderId;

            documentViewInfo.RefreshData();
        }

        public async Task OpenActivity(IInteractive i, ItemUniqueId itemUID)
        {
            // The item is opened on a thread-pool thread, and Show runs after the await resumes on
            // the calling context.
            var doc = await Task.Run(() => OpenItem(itemUID.Id, itemUID.Boid));    
            doc.Show();
        }


        /// <summary>
        /// A menu entry is allowed only when the selected item's object type has a non-empty
        /// security group and the user holds ExecuteOrDelete on that item.
        /// </summary>
        public bool CanMenuItemBeAdded(string menuKey)
        {
            string boGUID =portal.GetItemBOGUID(selectedItemUId.Id);
            var itemInfo = portal.ConfigurationInfo.BusinessObjectInfos[boGUID];

            return (itemInfo != null &&
                    !String.IsNullOrEmpty(itemInfo.SecurityGroupGUID) &&
                    portal.User.HasPermission(itemInfo.SecurityGroupGUID, ItemPermission.ExecuteOrDelete, itemInfo, selectedItemUId.Id, null));
        }

        public Task ShowDocumentWizard(IInteractive i)
        {
            var document = CreateItem(DocumentWizardGUID);
            document.Show();

            return Task.FromResult(true);
        }

        /// <summary>
        /// Does nothing when there is no selection; otherwise it asks for confirmation with an
        /// empty replace table, then deletes and refreshes.
        /// </summary>
        public Task DeleteItem(IInteractive i)
        {
            if (SelectedItem != default)
            {
                Hashtable ht = new Hashtable();
                string msg = "BW2ItemDeletePrompt";

                if (i.Ask(new AskInformationInfo<OkCancelResult>
                {
                    ReplaceTable = ht,
                    Message = msg,
                    Title = "BW2ItemDeleteTitle"
                }) == OkCancelResult.Ok)
                {
                    portal.DeleteItem(SelectedItem.Id, SelectedItem.Boid);

                    documentViewInfo.RefreshData();
                }
            }
            return Task.FromResult(true);
        }



        /// <summary>
        /// Converts result rows in order into display items, picking a thumbnail or type icons for
        /// each.
        /// </summary>
        public List<DocumentItemInfo> ProcessDocumentData(List<DataRow> tableRows)
        {
            var processedModel = new List<DocumentItemInfo>();

            foreach (DataRow row in tableRows)
            {

                long boid = Convert.ToInt64(row["Document_BOID"]);
                string guid = portal.GetItemGUIDbyID(boid);
                long ItemId = Convert.ToInt64(row["Document_ID"]);

                Image smallImage = null;
                Image mediumImage = null;
               // A database null becomes a null byte array, which selects the icon branch below.
               var imageBytes= row["Document_ThumbnailData"] == DBNull.Value ? null:(byte[])row["Document_ThumbnailData"];
                Image largeImage = null;

                if (imageBytes is not null)
                {
                    // One thumbnail serves all sizes; the MemoryStream is left open because
                    // Image.FromStream needs its stream for the image's lifetime.
                    largeImage = smallImage = mediumImage = Image.FromStream(new MemoryStream(imageBytes));
                }

                else
                {
                    // Without a thumbnail, icons are looked up by the type text at 16, 32 and 128
                    // pixels with exact size matching.
                    string type = Convert.ToString(row["Document_Type"]);
                    smallImage = portal.Images.GetImage(type, new Size(16, 16), ImageCache.MatchingRule.Exact);
                    mediumImage = portal.Images.GetImage(type, new Size(32, 32), ImageCache.MatchingRule.Exact);
                    largeImage = portal.Images.GetImage(type, new Size(128, 128), ImageCache.MatchingRule.Exact);
                }



                var description = CreateDescription(row);
                

                // ExtraLargeImage reuses the 128-pixel image, and SourceDataRowHashCode records
                // the source DataRow's hash code.
                processedModel.Add(new DocumentItemInfo
                {
                    ItemId = new ItemUniqueId(ItemId, boid, guid),
                    DocumentText = Convert.ToString(row["Document_DisplayName"]),
                    Description = description,
                    SmallImage = smallImage,
                    MediumImage = mediumImage,
                    LargeImage = largeImage,
                    ExtraLargeImage = largeImage,
                    Text = Convert.ToString(row["Document_DisplayName"]),
                    Enabled = true,
                    DocumentType = Convert.ToString(row["Document_Type"]),
                    WriteTime = Convert.ToDateTime(row["Document_Modification_Date"]),
                    Size = Convert.ToInt64(row["Document_Size"]),
                    SourceDataRowHashCode = row.GetHashCode()
                });
            }

            return processedModel;
        }

        /// <summary>
        /// Builds three lines, for example "Locked by: A", "Owner: B" and "Modified By: C", with
        /// each name taken from the portal cache by its user or personnel ID.
        /// </summary>
        string CreateDescription(DataRow row)
        { 
            var sb = new StringBuilder();
            long lockUserID = Convert.ToInt64(row["Document_Lock_User_ID"]);
            string lockUserName = portal.Cache.GetItemTextMedium(lockUserID);

            long personalID = Convert.ToInt64(row["Document_Personnel_ID"]);
            string owner = portal.Cache.GetItemTextMedium(personalID);

            long modifUserID = Convert.ToInt64(row["Document_Modification_User_ID"]);
            string modifierName = portal.Cache.GetItemTextMedium(modifUserID);

            sb.AppendLine("Locked by: " + lockUserName);
            sb.AppendLine("Owner: " + owner);
            sb.AppendLine("Modified By: " + modifierName);
            return sb.ToString();
        }

        /// <summary>
        /// Builds the filtered query, fetches one page of rows and converts them; on initialization
        /// it restarts paging and also appends folder entries.
        /// </summary>
        public async Task<List<DocumentItemInfo>> GetViewData(IInteractive interactive,  string searchText, string hostFilterSQL = "", NavigationItemFolderList folderList = null, IEnumerable<NavigationItemFolderInfo> rootFolders = null, bool isInitialization=false)
        {
            // A closed item returns an empty list without querying.
            if(IsClosed)
            {
                return Enumerable.Empty<DocumentItemInfo>().ToList();
            }



            // RowNumber, ordered by Document_ID, is what PaginationProcessing pages on, and the
            // display name joins name and type; the bracketed placeholders are passed through
            // ReplaceSQL before execution.
            var mainQuery = @"
                        SELECT ROW_NUMBER() OVER (ORDER BY Document_ID) AS 'RowNumber',
                        *,
                        {fn concat(Document_Name,Document_Type)} AS Document_DisplayName FROM terpDocuments
                        LEFT JOIN terpDocuments2 ON Document_ID = Document2_ID
                        GENERATE_COLUMN(Document_Identifier_Dimension_IDLIST,Document_ID,SELECT DocumentLink_Document_ID, DocumentLink_Item_ID FROM terpDocumentsLinks INNER JOIN terpDimensions ON Dimension_ID = DocumentLink_Item_ID AND Dimension_BOID IN ([{GetItemIDByGuid(bb649cc9-0a13-4a78-9b3d-f13a2aff8e5b)}], [{GetItemIDByGuid(9c8da30c-6cad-4b2c-af39-4ebfebd93a70)}]) WHERE DocumentLink_Document_ID IN (Parent.IDs))
                        GENERATE_COLUMN(Document_DocumentLink_Item_IDLIST,Document_ID,SELECT DocumentLink_Document_ID, DocumentLink_Item_ID FROM terpDocumentsLinks INNER JOIN tbw2Items ON Item_ID = DocumentLink_Item_ID WHERE DocumentLink_Document_ID IN (Parent.IDs))
                        GENERATE_COLUMN(Document_DocumentLink_Project_IDLIST,Document_ID,SELECT DocumentLink_Document_ID, DocumentLink_Item_ID FROM terpDocumentsLinks INNER JOIN tbw2Items ON Item_ID = DocumentLink_Item_ID AND Item_BOID IN ([{GetBusinessObjectMemberIDs(37fb636f-8d25-44f6-ac07-ca80c335963e)}])  WHERE DocumentLink_Document_ID IN (Parent.IDs))
                        ";


            // Private documents are hidden unless the user is an admin, and recycled documents,
            // attachments and one object type are excluded.
            var condition = @" WHERE
                        ([{SQLTemplate.Documents.WhereHidePrivate}] or [{IsAdmin()}] = 1)
                        AND Document_RecycleBin=0 AND Document_IsAttachment=0
                        AND Document_BOID <> [{GetItemIDByGuid(e0dc9b8e-5983-42b7-ab5d-8fa802c549b7)}]
                        ";

            // An empty host filter adds nothing; otherwise it is joined with AND.
            var hostFilter = string.IsNullOrEmpty(hostFilterSQL) ? string.Empty : " AND " + hostFilterSQL;

            string folderFilter = string.Empty;

            // With a folder selected, the stored explorer tags filter supplies the restriction,
            // with its ID and folder placeholders substituted.
            if (selectedFolder != 0)
            {
                var filter = this.hostControl.FilterToolbar.GetFilterFromDB(Constants.DocumentManagement.Filters.ExplorerTagsFilter.Id);
                // If that filter is not found in the database, no folder restriction is applied.
                if (filter is not null)
                {
                    filter.ExtKey = selectedFolder.ToString();
                    folderFilter = "AND " + this.ReplaceSQL(filter.SQLRestriction)
                         .Replace("[{IDFIELD}]", "Document_ID")
                          .Replace("[{FOLDERID}]", selectedFolder.ToString());
                }
            }

            var fullTextSearch = string.Empty;
            if (!string.IsNullOrEmpty(searchText))
            {
                // A search text adds a full-text condition built for the document object on
                // Document_ID.
                var search = ContainerFactory.GetItem<IFullTextSearch>();
                fullTextSearch = "AND " + search.GetFulltextSearchSQL(searchText, Constants.DocumentManagement.Objects.Document.Id, "Document_ID");
            }

            // The fragments are joined with spaces, so empty fragments contribute only whitespace.
            string query = mainQuery + ' ' + condition + ' ' + hostFilter + ' ' + folderFilter + ' ' + fullTextSearch;


            // Initialization restarts at zero and each later call advances one page: 0 gives rows
            // 1–200, and the next call uses 200 and gives rows 201–400.
            if (isInitialization)
            {
                CurrentDataRowsCount = 0;
            }
            else
            {
                CurrentDataRowsCount += BatchRowsCount;
            }
            var queryResult = PaginationProcessing(ReplaceSQL(query));
            // The unpaged query is kept so that GetDataRow can fetch a single row later by appending
            // a Document_ID condition to this same text.
            GetDataSQL = ReplaceSQL(query);

            var documentsTable = await portal.GetTableAsync(queryResult);
            
            // The item may close while the query is awaited, so this is checked again before any
            // rows are processed.
            if (this.IsClosed)
            {
                return new List<DocumentItemInfo>();
            }

            var tableRows = documentsTable.GetDataTable().Select();
            var processedModel = ProcessDocumentData(tableRows.ToList());


            // Folder entries are added only with the first page, after its documents, so later
            // pages do not repeat them.
            if (isInitialization)
            {
                AddFoldersObjects(processedModel, folderList, rootFolders);
            }
            return processedModel;
        }





        /// <summary>
        /// Wraps the query in a CTE and keeps the rows whose RowNumber lies in the current window;
        /// with CurrentDataRowsCount 200 it keeps RowNumber 201 through 400. An empty query yields
        /// an empty string.
        /// </summary>
        string PaginationProcessing(string dataQuery)
        {
            if(string.IsNullOrEmpty(dataQuery))
            {
                return string.Empty;
            }


            var result = string.Format(@"WITH OrderedDocuments AS
                          (
                         {0}
                          )
                          Select * from OrderedDocuments
                        where RowNumber > {1} and RowNumber <= {2}",dataQuery,CurrentDataRowsCount,CurrentDataRowsCount+BatchRowsCount);

            return result;

        }

        private void AddFoldersObjects(List<DocumentItemInfo> model, NavigationItemFolderList folderItems, IEnumerable<NavigationItemFolderInfo> navigationFoldersRootList)
        {
            // With no folders known, no folder entries are added, even at the root.
            if ((folderItems == null) || folderItems.Count == 0) 
                return;

            // At the root the supplied root folders are shown, otherwise the children whose
            // ParentId is the selected folder.
            var searchedFolders = selectedFolder == 0? navigationFoldersRootList : folderItems.Where(w => w.ParentId == selectedFolder).Select(s => s);
            if (searchedFolders == null) 
                return;

            foreach (var folder in searchedFolders.ToList())
            {
                string gtype = "folder";
                var s16 = portal.Images.GetImage(gtype, new Size(16, 16), ImageCache.MatchingRule.Exact);
                Bitmap lImage = portal.Images.GetImage(gtype, new Size(32, 32), ImageCache.MatchingRule.Exact);
                var xlImage = portal.Images.GetImage(gtype, new Size(128, 128), ImageCache.MatchingRule.Exact);

                // Folder entries carry BOID 0, an empty GUID and IsFolder, which sets them apart
                // from document entries.
                model.Add(new DocumentItemInfo()
                {
                    Enabled = true,
                    DocumentType = "",
                    ItemId = new ItemUniqueId(folder.Id, 0, ""),
                    Title = folder.Text,
                    DocumentText = folder.Text,
                    IsVisible = true,
                    SmallImage = s16,
                    MediumImage = lImage,
                    LargeImage = xlImage,
                    ExtraLargeImage = xlImage,
                    IsFolder= true
                });
            }
        }

        public async Task OpenItemAction(IInteractive interactive, ItemUniqueId itemUID)
        {
                // Opens on a thread-pool thread, then shows the item after resuming on the
                // caller's context.
                var item = await Task.Run(() => OpenItem(itemUID.Id, itemUID.Boid));
            item.Show();
        }


        /// <summary>
        /// Returns the view, which is null before OnLayout has created it.
        /// </summary>
        public override IMenuProvider GetMenuProvider()
        {
            return View;
        }
        /// <summary>
        /// Opens the item, checks that the action may run, invokes it and saves any changes, then
        /// closes the item unless the action is the show action.
        /// </summary>
        public async Task InvokeAction(IInteractive i, string key, long id, ActionCallerInfo actionCallerInfo)
        {
            BusinessItem businessItem = null;
            try
            {
                BusinessObjectInfo relatedInfo = null;

                // A related BOID of zero means no related object info is passed to OpenItem.
                if (actionCallerInfo.RelatedItemBOID != 0)
                {
                    relatedInfo = portal.ConfigurationInfo.BusinessObjectInfos[actionCallerInfo.RelatedItemBOID];
                }

                 businessItem = await Task.Run(()=> portal.OpenItem(id, BusinessItem.OpenStyle.Normal, relatedInfo));


                // An item that could not be opened ends the call silently, and finally has nothing
                // to close.
                if (businessItem == null)
                {
                    return;
                }

                if (businessItem.Actions.Exists(key))
                {
                    var action = businessItem.Actions[key];

                    // For an action that cannot execute, a locked item throws before a read-only
                    // one; if the item is neither, the action is still invoked below.
                    if (action is not null && !action.IsExecutable())
                    {
                        if (businessItem.Locked)
                        {
                            throw new BW2SecurityException("ItemLocked");
                        }
                        if (businessItem.ReadOnly)
                        {
                            throw new BW2SecurityException("ItemReadOnly");
                        }
                    }
                }

                // The caller info is attached before the invoke so the action can read it; an
                // unknown key then returns without invoking.
                businessItem.ActionCallerInfo = actionCallerInfo;
                if (!businessItem.Actions.Exists(key))
                {
                    return;
                }
                businessItem.Actions[key].Invoke();

                // Saving happens only if the action left unsaved changes, and it runs off the
                // calling thread.
                if (businessItem.NeedsSave())
                {
                    await Task.Run(()=> businessItem.Save());
                }
            }
            finally
            {
                try
                {
                    // Errors from closing are swallowed so they do not replace an exception
                    // already thrown by the try block.
                    if (key != documentShowPropertyActionName && businessItem != null)
                    {
                        businessItem.Close();
                    }
                }
                catch
                {

                }

            }

        }

        /// <summary>
        /// Lists the GUIDs of the document group's member objects for which the user has static
        /// Read permission.
        /// </summary>
        public IEnumerable<string> GetBusinessGuids(IInteractive interactive)
        {
            List<string> guids = new List<string>();
            var group = Portal.ConfigurationInfo.BusinessObjectGroupInfos[Constants.DocumentManagement.Groups.Documents.Guid];

            guids.AddRange(group.Members().Select(i => i.GUID));

            return guids.Where(guid =>
           {
               var boi = Portal.ConfigurationInfo.BusinessObjectInfos[guid];

               return Portal.User.HasPermissionStatic(boi.SecurityGroupGUID,
                                                      ItemPermission.Read,
                                                      null,
                                                      0, null);
           }).ToList();


        }

        public void SetNavModel(NavigationControlInfo navigationControlInfo)
        {
            this.navigationControlInfo = navigationControlInfo;
        }

        public async Task SaveDropedDocuments(IInteractive interactive, IEnumerable<string> filesPathes)
        {
            var documentService = ContainerFactory.GetItem<IDocumentService>();
            List<ItemUniqueId> newItemsIds = new List<ItemUniqueId>();
            foreach (string path in filesPathes)
            {
                // Checked before each file, so documents created before the item closed remain
                // created.
                if (IsClosed)
                {
                    throw new BW2CancelledException("Uploading documents cancelled since the owner object has been closed", null);
                }
                FileInfo temp = new FileInfo(path);

                // For "report.pdf" the name becomes "report" and the type ".pdf"; the current user
                // becomes the owner.
                var parameters = new CreateDocumentParameters()
                {
                    SourceFileFullPath = temp.FullName,
                    SourceFileDisplayName = temp.Name,
                    Name = temp.Name.Substring(0, temp.Name.Length - temp.Extension.Length),
                    Type = temp.Extension,
                    OwnerId = portal.User.ID
                };

                // ConfigureAwait(false) lets the rest of the loop and the folder assignment
                // continue on a thread-pool thread.
                newItemsIds.Add(await documentService.CreateDocumentAsync(parameters).ConfigureAwait(false));  
            }

            
            // New documents are filed into the selected folder only; at the root they stay
            // unfiled.
            if(selectedFolder != 0)
            {
                await SetItemsFolder(interactive, newItemsIds, selectedFolder);
            }
        }

        public bool UserHasPermission(IInteractive i, string securityGroup, ItemPermission permission, BusinessObjectInfo boi)
        {
            return portal.User.HasPermission(securityGroup, permission, boi, 0, null);
        }

        /// <summary>
        /// Looks up configuration through the application-wide portal rather than the portal field.
        /// </summary>
        public BusinessObjectInfo GetBusinessObjectInfo(IInteractive interactive, string guid)
        {
            return Application.Portal.ConfigurationInfo.BusinessObjectInfos[guid];
        }

        /// <summary>
        /// Describes the selected documents by name, size, time and portal ID and tags the object
        /// with the portal GUID.
        /// </summary>
        public PortalDocumentDataObject GetPortalDocumentDataObject(IEnumerable<DocumentItemInfo> selectedDocuments)
        {
            var itemsList = new List<PortalDocumentDataObject.SelectedItem>();

            foreach (var doc in selectedDocuments)
            {
                itemsList.Add(new PortalDocumentDataObject.SelectedItem
                {
                    FileName = doc.Text,
                    FileSize = doc.Size,
                    WriteTime = doc.WriteTime,
                    PortalFileId = doc.ItemId.Id,
                    PortalFileBoid = doc.ItemId.Boid
                });
            }

            var pdd = new PortalDocumentDataObject(itemsList.ToArray(), Portal.GUID);
            // Each format name is set with a null value on the data object.
            pdd.SetData(CFSTR_FILEDESCRIPTORW, null);
            pdd.SetData(CFSTR_FILECONTENTS, null);
            pdd.SetData(CFSTR_PERFORMEDDROPEFFECT, null);
            pdd.SetData(CFSTR_PORTALDOCDATAOBJECT, null);

            return pdd;
        }

        /// <summary>
        /// A zero folder or an empty selection returns without calling the navigation model.
        /// </summary>
        public async Task SetItemsFolder(IInteractive interactive, IEnumerable<ItemUniqueId> selectedDocumentsIds, long folderId)
        {
            if (folderId == 0)
            {
                return;
            }
            if (!selectedDocumentsIds.Any())
            {
                return;
            }

            // navigationControlInfo is the value supplied through SetNavModel.
            await navigationControlInfo.SetFolderAction(interactive, folderId, selectedDocumentsIds);
        }

        /// <summary>
        /// Returns stored settings when present; otherwise the last callback supplies defaults with
        /// the Large view style.
        /// </summary>
        public DocumentExplorerUserSettingsInfo LoadSettings()
        {
            DocumentExplorerUserSettingsInfo settings = null;

            UserSettings.LoadUserSetting(DocumentExplorerSettingsKey, (stream) =>
            {
                // The binder restricts which types deserialization may create.
                IFormatter formatter = new BinaryFormatter { Binder = new UserSettingsSerializationBinder() };
                // The stream is rewound because deserialization reads from its current position.
                stream.Seek(0, SeekOrigin.Begin);
                settings = (DocumentExplorerUserSettingsInfo)formatter.Deserialize(stream);
            }, null, () =>
            {
                // Default settings.
                settings = new DocumentExplorerUserSettingsInfo()
                {
                    ViewStyle = WinExplorerViewStylesEnum.Large
                };
            });

            return settings;
        }

        public ActionsObjectInfo GetActionsObjectInfo(IInteractive i, ItemUniqueId itemUID)
        {
            return new ActionsObjectInfo() { BusinessObjectInfo = portal.ConfigurationInfo.BusinessObjectInfos[itemUID.Guid], ItemId = itemUID.Id };
        }

        /// <summary>
        /// Writes the settings with BinaryFormatter under the same key that LoadSettings reads.
        /// </summary>
        public void SaveUserSettings(DocumentExplorerUserSettingsInfo documentExplorerSettings)
        {
            UserSettings.SaveUserSetting(DocumentExplorerSettingsKey, (stream) =>
            {
                using (new StreamWriter(stream))
                {
                    IFormatter formatter = new BinaryFormatter();
                    formatter.Serialize(stream, documentExplorerSettings);
                }
            });
        }

        public void PopupMenuImagesProcessing(IDictionary<string, Image> imgDic)
        {
            // Index-based access avoids holding an enumerator while values are replaced.
            for (int i = 0; i < imgDic.Count; i++)
            {
                var item = imgDic.ElementAt(i);
                // An empty key gets a null image; any other key gets the 16-pixel portal image
                // with that name.
                imgDic[item.Key] = item.Key.IsEmpty() ? null : (Image)Portal.Images.GetImage(item.Key, new Size(16, 16));
            }
        }

        // Restricts deserialized user settings to the settings' own types and plain system types.
        sealed class UserSettingsSerializationBinder : SerializationBinder
        {
            /// <summary>
            /// Types from the settings assembly are accepted by name, and types from the core
            /// library only when IsAllowedSystemType approves them; delegates and unresolved names
            /// throw.
            /// </summary>
            public override Type BindToType(string assemblyName, string typeName)
            {
                Assembly settingsAssembly = typeof(DocumentExplorerUserSettingsInfo).Assembly;
                Assembly systemAssembly = typeof(object).Assembly;
                string simpleName = new AssemblyName(assemblyName).Name;

                Type type = null;
                if (simpleName == settingsAssembly.GetName().Name)
                {
                    type = settingsAssembly.GetType(typeName);
                }
                else if (simpleName == systemAssembly.GetName().Name && IsAllowedSystemType(typeName))
                {
                    type = systemAssembly.GetType(typeName);
                }

                if (type == null || typeof(Delegate).IsAssignableFrom(type))
                {
                    throw new SerializationException("Unexpected type in user settings: " + typeName);
                }

                return type;
            }

            /// <summary>
            /// Cuts off generic arguments and takes the namespace:
            /// "System.Collections.Generic.List`1[[...]]" gives "System.Collections.Generic" and
            /// passes, while "System.IO.FileInfo" gives "System.IO" and fails.
            /// </summary>
            static bool IsAllowedSystemType(string typeName)
            {
                int genericStart = typeName.IndexOf('[');
                string plainName = genericStart < 0 ? typeName : typeName.Substring(0, genericStart);
                int lastDot = plainName.LastIndexOf('.');
                string typeNamespace = lastDot < 0 ? string.Empty : plainName.Substring(0, lastDot);

                return (typeNamespace == "System" || typeNamespace == "System.Collections.Generic")
                    && plainName != "System.DelegateSerializationHolder"
                    && plainName != "System.UnitySerializationHolder";
            }
        }
    }
}
