/*
 * Fetches prime documents from the C Portal API and returns them as a Table whose columns match
 * the portal's standard document SQL template. It also works out which actions a document row
 * offers. Load and LoadDeleted build the same query, differing only in Status, and both go through
 * the private Load. That Load fetches the results, builds the empty template table once, fills a
 * clone of it row by row and returns it. GetActionInfos reads back columns written by Load,
 * fetches the document's allowed operations and hands both to DocumentModelCommandsFactory.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using static OblaTec.BW2Browser.BusinessObjects.ObjectActions;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions;
using Nortavex.CPortalIntegration.DocumentManagement.Commands;
using Nortavex.CPortalIntegration.OpenAPIs;

namespace Nortavex.CPortalIntegration.DocumentManagement
{
    public class DocumentCollectionModel
    {
        /// <summary>
        /// Guards the one-time creation of templateTable when several loads run at once.
        /// </summary>
        private readonly object lockCheck = new object();
        private readonly ICPortalConnection connection;
        private readonly Portal portal;
        /// <summary>
        /// Empty table with only the column layout of the standard document select. It is built on
        /// the first Load and reused as the schema for every later result.
        /// </summary>
        private Table templateTable;

        public DocumentCollectionModel(Portal portal)
        {
            this.portal = portal;
            connection = ContainerFactory.GetItem<ICPortalConnection>(null);
        }

        /// <summary>
        /// Requests active documents; topCount is sent as the query Limit and searchText as the
        /// search value.
        /// </summary>
        public Task<Table> Load(ICollection<IPrimeDocumentFilter> filters, int topCount,
            string searchText)
        {
            return Load(new GetPrimeDocumentsQuery
            {
                Filters = filters,
                Limit = topCount,
                SearchValue = searchText,
                Status = PrimeDocumentStatus.Active
            });
        }

        public Task<Table> LoadDeleted(ICollection<IPrimeDocumentFilter> filters, int topCount,
            string searchText)
        {
            return Load(new GetPrimeDocumentsQuery
            {
                Filters = filters,
                Limit = topCount,
                SearchValue = searchText,
                Status = PrimeDocumentStatus.Deleted
            });
        }

        private async Task<Table> Load(GetPrimeDocumentsQuery query)
        {
            var results = await connection.Client.ApiV1PrimeDocumentGetPrimeDocumentsAsync(query)
                .ConfigureAwait(false);

            // The outer check skips the lock once the template exists. The inner check stops a
            // second thread from building it again after waiting on the lock.
            if (templateTable == null)
                lock (lockCheck)
                {
                    if (templateTable == null) templateTable = LoadTemplateTable();
                }

            // Rows are filled on a clone, leaving templateTable as the shared template for later
            // calls.
            var result = templateTable.Clone();
            // The table is sized by results.Count up front, and i then addresses the rows in the
            // order the API returned them.
            result.Rows.Add(results.Count);

            var i = 0;
            foreach (var item in results)
            {
                result.SetValue(i, "Document_ID", item.Id);
                result.SetValue(i, "Document_BOID", item.Boid);
                result.SetValue(i, "Document_Flag_Dimension_ID", item.FlagDimensionId);
                result.SetValue(i, "Document_Priority_Dimension_ID", item.PriorityDimensionId);
                result.SetValue(i, "Document_Private_Dimension_ID", item.PrivateDimensionId);
                result.SetValue(i, "Document_Language_Dimension_ID", item.LanguageDimensionId);
                result.SetValue(i, "Document_Subject", item.Subject);
                result.SetValue(i, "Document_Name", item.Name);
                // Name and Type are joined with no separator, for example "Report" and "pdf" give
                // "Reportpdf".
                result.SetValue(i, "Document_DisplayName", item.Name + item.Type);
                result.SetValue(i, "Document_Type", item.Type ?? string.Empty);
                result.SetValue(i, "Document_Size", item.SizeInBytes);
                result.SetValue(i, "Document_Lock_User_ID", item.CheckOutUserId);
                result.SetValue(i, "Document_Lock_Date", item.CheckOutDate);
                result.SetValue(i, "Document_Lock_Computer", item.CheckOutComputer);
                result.SetValue(i, "Document_Personnel_ID", item.OwnerUserId);
                result.SetValue(i, "Document_Revision", item.Revision);
                result.SetValue(i, "Document_Creation_User_ID", item.CreatedByUserId);
                result.SetValue(i, "Document_Modification_User_ID", item.ModifiedByUserId);
                result.SetValue(i, "Document_IsArchived", item.IsArchived);
                result.SetValue(i, "Document_Archive", item.IsInvalid);
                result.SetValue(i, "Document_Web_Active", item.IsWebActive);
                result.SetValue(i, "Document_Modification_Date", item.ModificationDate);
                result.SetValue(i, "Document_Creation_Date", item.CreationDate);
                result.SetValue(i, "Document_Version", item.DocumentVersion);
                result.SetValue(i, "Document_Versions_AutoSave", item.VersionsAutoSave);
                result.SetValue(i, "Document_RecycleBinDate", item.DateOfDeletion);
                // A missing deleting user is stored as 0 rather than null.
                result.SetValue(i, "Document_RecycleBin_User_ID", item.DeletedByUserId ?? 0);
                result.SetValue(i, "Document_SerialLetter_Status_Dimension_ID", item.SerialLetterStatus);
                i++;
            }

            return result;
        }

        /// <summary>
        /// Rebuilds a DocumentCollectionModeltem from a row produced by Load, so every column key
        /// read here must be present. The allowed-operations call blocks until it completes.
        /// Archived and web-active become true for any nonzero value, and IsAttachment is always
        /// false.
        /// </summary>
        public IReadOnlyList<ActionInfo> GetActionInfos(
            Dictionary<string, object> itemRowValues, 
            ObjectActionsRequestContext objectActionsRequestContext)
        {
            var operations = connection.Client.ApiV1PrimeDocumentGetAllowedOperationsAsync(Convert.ToInt32(itemRowValues["Document_ID"]))
                .ConfigureAwait(false).GetAwaiter().GetResult().DocumentOperations;
            var documentModelItem = new DocumentCollectionModeltem
            {
                OwnerUserId = Convert.ToInt64(itemRowValues["Document_Personnel_ID"]),
                IsArchive = Convert.ToInt32(itemRowValues["Document_IsArchived"]) != 0,
                IsPublishedForWebUsers = Convert.ToInt32(itemRowValues["Document_Web_Active"]) != 0,
                CheckedOutUserId = Convert.ToInt64(itemRowValues["Document_Lock_User_ID"]),
                SerialLetterStatus = (SerialLetterStatus)Convert.ToInt32(itemRowValues["Document_SerialLetter_Status_Dimension_ID"]),
                IsAttachment = false,
                Type = itemRowValues["Document_Type"].ToString(),
                Operations = operations
            };

            return GetActionInfos(documentModelItem, objectActionsRequestContext);
        }

        /// <summary>
        /// A new factory is created per call. It first derives the commands for the item, then
        /// converts those commands into the action list.
        /// </summary>
        public IReadOnlyList<ActionInfo> GetActionInfos(DocumentCollectionModeltem documentModelItem,
            ObjectActionsRequestContext objectActionsRequestContext)
        {
            var factory = new DocumentModelCommandsFactory(portal);
            var commands = factory.GetCommands(documentModelItem, objectActionsRequestContext);
            return factory.GetObjectActions(commands);
        }

        private Table LoadTemplateTable()
        {
            // Appending WHERE 1=0 makes the query return no rows, so only the column structure
            // comes back.
            var sql = portal.ReplaceSQL("[{SQLTemplate.Documents.SelectStandard}]") + " WHERE 1=0";
            return portal.GetTableNoCacheUpdate(sql);
        }
    }
}
