/*
 * Links a document to another item and keeps that item's attachment counter and server events in
 * step with the link. The document and linked-item properties hold either a plain numeric ID or an
 * IResolveID for a value resolved during the same save, and both unique-ID properties translate
 * either form. Saving first asks for web-active confirmation in OnBeforeSave. OnSaveInternal then
 * runs any save action registered for the link's business object and posts update events into the
 * save script. Deleting goes through the static OnDeleteItem, which reads the link row, may ask
 * for confirmation and then queues events and a counter recount into the delete's additional
 * script.
 */
namespace Nortavex.Business.CRM.Documents
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Linq;
    using OblaTec.BW2Global;
    using Nortavex.BW2Client.Extensions;
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.BusinessObjects;
    using OblaTec.BW2Browser.Database;
    using OblaTec.BW2Browser.Infos;
    using OblaTec.BusinessSuite.Documents;
    using static Nortavex.Business.Constants;
    using Nortavex.ObjectModel;
    using Nortavex.Diagnostics.Extensions;
    using Nortavex.Utils;
    
    public class DocumentLink : BusinessItem
    {
        private static readonly TraceSource traceSource = new TraceSource("Business.DocumentManagement");

        /// <summary>
        /// Keyed by the link's business object ID. OnCreate registers only the attachment-link
        /// type, so only those links run extra save work.
        /// </summary>
        private IDictionary<long, Action<DBScript, Hashtable>> onSaveActions;

        /// <summary>
        /// Returns Empty when unset. An IResolveID gives ID 0 with the resolver's BOID and value; a
        /// numeric ID gets its BOID looked up through the portal.
        /// </summary>
        public ItemUniqueId RelatedItemUniqueId
        {
            get
            {
                if (Properties["DocumentLink_Item_ID"].IsEmpty)
                {
                    return ItemUniqueId.Empty;
                }

                var resolveId = Properties["DocumentLink_Item_ID"].Value as IResolveID;

                if (resolveId != null)
                {
                    return new ItemUniqueId(0, resolveId.BOId, resolveId.InValue);
                }

                var relatedItemId = Properties["DocumentLink_Item_ID"].ValueAsInt64;
                return new ItemUniqueId(relatedItemId, Portal.GetItemBOID(relatedItemId));
            }
        }

        /// <summary>
        /// Same translation as RelatedItemUniqueId, except that a numeric ID always takes the fixed
        /// Document business object ID instead of a lookup.
        /// </summary>
        public ItemUniqueId DocumentUniqueId
        {
            get
            {
                if (Properties["DocumentLink_Document_ID"].IsEmpty)
                {
                    return ItemUniqueId.Empty;
                }

                var resolveId = Properties["DocumentLink_Document_ID"].Value as IResolveID;

                if (resolveId != null)
                {
                    return new ItemUniqueId(0, resolveId.BOId, resolveId.InValue);
                }

                return new ItemUniqueId(Properties["DocumentLink_Document_ID"].ValueAsInt64, DocumentManagement.Objects.Document.Id);
            }
        }

        public static void OnDeleteItem(long itemId, BusinessObjectInfo businessObject, DeleteInfo info)
        {
            // The LEFT JOINs keep the link row even when the linked item or document row is
            // absent, so those cases can be told apart below.
            var query =
                $@"SELECT DocumentLink_Item_ID, DocumentLink_BOID, DocumentLink_Document_ID
, tItem.Item_ID, tItem.Item_BOID
, tDocumentLinkItem.Item_Guid AS DocumentLinkGuid
, Document_Web_Active
FROM terpDocumentsLinks
JOIN tbw2Items tDocumentLinkItem ON tDocumentLinkItem.Item_ID = DocumentLink_ID
LEFT JOIN tbw2Items tItem ON tItem.Item_ID = DocumentLink_Item_ID
LEFT JOIN terpDocuments ON Document_ID = DocumentLink_Document_ID
WHERE DocumentLink_ID = {itemId}";

            var docLink = info.Portal
                .GetTableNoCacheUpdate(query)
                .GetTableRows()
                .Select(r => new
                {
                    LinkGuid = Convert.ToString(r["DocumentLinkGuid"]),
                    LinkItemId = Convert.ToInt64(r["DocumentLink_Item_ID"]),
                    ItemId = Convert.ToInt64(r["Item_ID"]),
                    ItemBoid = Convert.ToInt64(r["Item_BOID"]),
                    DocumentId = Convert.ToInt64(r["DocumentLink_Document_ID"]),
                    DocumentBoid = Convert.ToInt64(r["DocumentLink_BOID"]),
                    IsWebActive = Convert.ToBoolean(r["Document_Web_Active"])
                }).FirstOrDefault();

            // No link row, or a link without an item ID, leaves nothing to clean up.
            if (docLink == null || docLink.LinkItemId == 0)
            {
                return;
            }

            // An item ID of 0 means no item row matched. A warning is logged and the delete
            // proceeds without posting events or recounting.
            if (docLink.ItemId == 0)
            {
                traceSource.Warning1($"Deleting document link [{itemId}], which refers to a non existing item [{docLink.LinkItemId}]");

                return;
            }

            // Deleting a link to a web-active document needs the user's confirmation; declining
            // throws BW2CancelledByUserException.
            if (docLink.IsWebActive && !DocumentWebActiveConfirmation.GetDocumentLinkDeleteConfirmation(info.Portal, docLink.ItemBoid))
            {
                throw new BW2CancelledByUserException("Cancelled");
            }

            // Remove sources from link objects
            var linkSourceItemBoInfo = info.Portal.ConfigurationInfo.BusinessObjectInfos[docLink.ItemBoid];
            // The linked item gets an update event carrying the link's GUID as ChildItem. It goes
            // only to the server when that item's business object allows server
            // create/update/delete events, and to all targets otherwise.
            var serverEvent = new ServerEventInfo(ServerEventEnum.UpdateEvent, docLink.ItemId, docLink.ItemBoid, info.Portal.User.ID, long.MaxValue, null, null);
            serverEvent.DataDictionary.Add("ChildItem", docLink.LinkGuid);
            var target = linkSourceItemBoInfo.AllowServerEventsCreateUpdateDelete ? ServerEventContext.TargetType.OnlyServer : ServerEventContext.TargetType.All;
            info.Portal.PostServerEvent(info.AdditionalDBScript, serverEvent, target);

            // Remove sources from link
            var documentBoInfo = info.Portal.ConfigurationInfo.BusinessObjectInfos[docLink.DocumentBoid];
            // The document gets the same kind of event, with long.MaxValue in place of the user
            // ID.
            var linkServerEvent = new ServerEventInfo(ServerEventEnum.UpdateEvent, docLink.DocumentId, docLink.DocumentBoid, long.MaxValue, long.MaxValue, null, null);
            linkServerEvent.DataDictionary.Add("ChildItem", docLink.LinkGuid);
            target = documentBoInfo.AllowServerEventsCreateUpdateDelete ? ServerEventContext.TargetType.OnlyServer : ServerEventContext.TargetType.All;
            info.Portal.PostServerEvent(info.AdditionalDBScript, linkServerEvent, target);

            // The counter is recomputed in the same additional script as the events.
            UpdateItemAttachmentCount(info.Portal, info.AdditionalDBScript, docLink.ItemId);
        }

        protected override void OnCreate()
        {
            base.OnCreate();

            this.onSaveActions = new Dictionary<long, Action<DBScript, Hashtable>>
            {
                { DocumentManagement.Objects.DocumentAttachmentLink.Id, this.OnSaveAttachmentLink },
            };
        }

        protected override void OnBeforeSave(ref bool Cancel)
        {
            base.OnBeforeSave(ref Cancel);

            // Confirmation uses the document ID and the related item's BOID. Both come out as 0 or
            // Empty when their properties are unset or unresolved.
            var confirmation = DocumentWebActiveConfirmation.GetDocumentLinkCreateConfirmation(Portal, DocumentUniqueId.Id, RelatedItemUniqueId.Boid);

            if (!confirmation)
            {
                throw new BW2CancelledByUserException("Cancelled");
            }
        }

        protected override void OnSaveInternal(DBScript dbs, Hashtable propertyResolver)
        {
            base.OnSaveInternal(dbs, propertyResolver);

            Action<DBScript, Hashtable> onSaveAction;
            // Only business objects registered in OnCreate have an extra action; other link types
            // skip it.
            if (this.onSaveActions.TryGetValue(this.BusinessObject.ID, out onSaveAction))
            {
                onSaveAction(dbs, propertyResolver);
            }

            // The linked item always gets an update event in dbs, addressed by resolver string
            // when unresolved and by numeric ID otherwise.
            var documentItemId = Properties["DocumentLink_Item_ID"].Value;

            if (documentItemId is IResolveID)
            {
                Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, (documentItemId as IResolveID).ToResolverString(), string.Empty, long.MaxValue, long.MaxValue, string.Empty, string.Empty);
            }
            else
            {
                long documentItem = Convert.ToInt64(documentItemId);
                Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, documentItem, long.MinValue, long.MaxValue, long.MaxValue, string.Empty, string.Empty);
            }

            // notify Document assigned for a fact that it is linked
            if (BusinessObject.ID == DocumentManagement.Objects.DocumentLink.Id && !(Properties["DocumentLink_Document_ID"].Value is IResolveID))
            {
                // only for real xmb documents - external events for documents in MB1 are handled by MB1
                long documentId = Properties["DocumentLink_Document_ID"].ValueAsInt64;
                // Only for plain document links whose document ID is already numeric. The
                // document's BOID is looked up before its update event is posted.
                long documentBOId = Portal.GetItemBOID(documentId);
                Portal.PostServerEvent(ServerEventEnum.UpdateEvent, documentId, documentBOId, string.Empty);
            }

        }

        /// <summary>
        /// Updates DocumentLink_IsAttachment field.
        /// </summary>
        /// <param name="dbs">db script for saving the document attachment information.</param>
        /// <param name="propertyResolver">The resolver.</param>
        private void OnSaveAttachmentLink(DBScript dbs, Hashtable propertyResolver)
        {
            var documentId = Properties["DocumentLink_Document_ID"].Value;
            if (documentId is IResolveID)
            {
                // The resolver string goes into the SQL in place of a numeric ID.
                documentId = (documentId as ResolveID).ToResolverString();
            }

            // Flags the linked document as an attachment, then recounts the owner's attachments in
            // the same script.
            dbs.AddSQL($"UPDATE terpDocuments SET Document_IsAttachment = 1 WHERE Document_ID = {documentId}");

            var documentItemID = Properties["DocumentLink_Item_ID"].Value;
            UpdateItemAttachmentCount(Portal, dbs, documentItemID);
        }

        /// <summary>
        /// Updates Item_ItemAttachmentCount counter field.
        /// </summary>
        /// <param name="portal">The portal.</param>
        /// <param name="script">The script.</param>
        /// <param name="itemId">The item ID.</param>
        private static void UpdateItemAttachmentCount(Portal portal, DBScript script, object itemId)
        {
            // The business object comes from the portal for a numeric ID, or from the resolver's
            // BOID. A resolver with BOID 0 is logged as critical and leaves this null, so the
            // method returns without updating.
            BusinessObjectInfo businessObjectInfo = null;
            var resolveId = itemId as IResolveID;

            if (resolveId == null)
            {
                businessObjectInfo = portal.GetItemBusinessObjectInfo(Convert.ToInt64(itemId));
            }
            else if (resolveId.BOId != 0)
            {
                // this can happen when itemId came from external system
                businessObjectInfo = portal.ConfigurationInfo.BusinessObjectInfos[resolveId.BOId];
            }
            else
            {
                traceSource.TraceEvent(TraceEventType.Critical, 1000, "Cannot update item attachment counter. ResolveId without BOID");
            }

            if (businessObjectInfo == null)
            {
                return;
            }

            // must be named: *_ItemAttachmentCount
            var itemAttachmentCountColumn = businessObjectInfo.GetPropertyNames().FirstOrDefault(i => i.EndsWith("_ItemAttachmentCount"));
            // Business objects without a property ending in "_ItemAttachmentCount" have no counter
            // to maintain.
            if (itemAttachmentCountColumn.IsEmpty())
            {
                return;
            }

            // The table holding the counter column and that table's ID column form the UPDATE
            // target.
            var table = portal.ConfigurationInfo.GetTableByColumn(itemAttachmentCountColumn);
            var tableInfo = portal.ConfigurationInfo.GetTableInfo(table);
            var tableIdColumn = tableInfo.IDColumn;

            if (itemId is IResolveID)
            {
                itemId = (itemId as IResolveID).ToResolverString();
            }

            // Counts attachment-link rows for the item whose document is not inline. For example,
            // three attachment links with one inline document give 2.
            var sql =
                $@"
DECLARE @AttachmentLinkBOId INT = {DocumentManagement.Objects.DocumentAttachmentLink.Id};
DECLARE @ItemAttachmentCount INT = (
    SELECT COUNT(*)
    FROM [dbo].[terpDocumentsLinks]
    JOIN [dbo].[terpDocuments] ON 
        [Document_ID] = [DocumentLink_Document_ID] AND
        [Document_IsInline] = 0
    WHERE 
        [DocumentLink_Item_ID] = {itemId} AND
        [DocumentLink_BOID] = @AttachmentLinkBOId
    );";

            // The counter is written only when it differs, with NULL treated as 0, so a stored
            // NULL and a count of 0 cause no update.
            var countFieldUpdateSql =
                $@"
{sql}

UPDATE {table} 
SET {itemAttachmentCountColumn} = @ItemAttachmentCount 
WHERE 
    {tableIdColumn} = {itemId} AND 
    ISNULL({itemAttachmentCountColumn}, 0) <> ISNULL(@ItemAttachmentCount, 0)";

            // Appended to the caller's script rather than run here.
            script.AddSQL(countFieldUpdateSql);
        }
    }
}
