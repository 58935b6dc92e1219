/*
 * Creates, copies and checks documents and attachments through one of two back ends. When
 * cPortalConnection.IsConfigured is true, the remote document API stores metadata, uploads content
 * and adds relations. If a later step fails, the document is deleted permanently. Otherwise,
 * business items are queued into a transactional DBScript. Rows created earlier in the same script
 * are referenced through ResolveID placeholders, and real ids are read back from the executed
 * result set by Guid. The public methods share the portal's progress bar, which each one shows and
 * then hides in a finally block.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Documents;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Nortavex;
using Nortavex.BusinessExtensions;
using Nortavex.BW2Client.Extensions;
using Nortavex.CPortalIntegration;
using Nortavex.CPortalIntegration.DocumentManagement;
using Nortavex.CPortalIntegration.DocumentManagement.Services;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Business.CRM.Documents
{
    internal class DocumentService : IDocumentService
    {
        /// <summary>
        /// Static and shared by all instances, used only for errors and warnings. Timing messages
        /// go through portal.Trace instead.
        /// </summary>
        private static readonly TraceSource trace = new TraceSource("Business.DocumentManagement");
        private readonly Portal portal;
        private readonly ITranslationService translationService;
        private readonly ICPortalConnection cPortalConnection;
        /// <summary>
        /// Resolved from ContainerFactory on the first read of .Value. It is only read in the
        /// remote branch of CreateDocumentFromTemplateAsync, so the database path never resolves
        /// it.
        /// </summary>
        private readonly Lazy<ISerialLetterDocumentService> serialLetterDocumentService = new Lazy<ISerialLetterDocumentService>(() => { return ContainerFactory.GetItem<ISerialLetterDocumentService>(); });
        /// <summary>
        /// Also resolved lazily. It is only read in the remote branches of
        /// CreateDocumentFromTemplateAsync and GetDocumentCopyPathAsync.
        /// </summary>
        private readonly Lazy<FileService> fileService = new Lazy<FileService>(() => { return ContainerFactory.GetItem<FileService>(); });

        public DocumentService(Portal portal, ICPortalConnection cPortalConnection, ITranslationService translationService)
        {
            this.portal = portal;
            this.translationService = translationService;
            this.cPortalConnection = cPortalConnection;
        }

        /// <summary>
        /// Only queues a DocumentLink item into the script; nothing reaches the database until the
        /// caller executes the script. Both ids are objects, so either one can be a plain id or a
        /// ResolveID for a row created earlier in the same script, as CopyDocument and
        /// SetRelatedLinks pass.
        /// </summary>
        public ItemUniqueId CreateLink(DBScript script, object itemId, object documentId)
        {
            var item = portal.CreateItem(Constants.DocumentManagement.Objects.DocumentLink.Guid, true);
            item.Properties["DocumentLink_Document_ID"].Value = documentId;
            item.Properties["DocumentLink_Item_ID"].Value = itemId;
            item.SaveAndCloseToDBScript(script);
            return item.UniqueId;
        }

        /// <summary>
        /// Sends every item id in one relation request for the document. The ids arrive already
        /// narrowed to int by the caller.
        /// </summary>
        private async Task CreateLinkViaCPortalAsync(List<int> itemIds, int documentId)
        {
            await cPortalConnection.Client.ApiV1PrimeDocumentAddDocumentRelationAsync(
                new AddDocumentRelationCommand
                {
                    DocumentId = documentId,
                    Items = itemIds.Select(id => new AddDocumentRelationDto { ItemId = id }).ToList()
                }).ConfigureAwait(false);
        }

        /// <summary>
        /// The parent is resolved from itemId only when no parent is passed; a supplied parent
        /// makes itemId irrelevant. The file must exist before anything is resolved or created. The
        /// document is only queued into the script, and the returned id is whatever the saved item
        /// holds before execution.
        /// </summary>
        public ItemUniqueId CreateAttachment(DBScript script, object itemId, string fileName, long userId = 0, string itemGuid = null,
            string fileExtension = null, bool isInline = false, IAttachmentParent parent = null)
        {
            var fileInfo = new FileInfo(fileName);
            if (!fileInfo.Exists)
            {
                throw new FileNotFoundException(fileName);
            }

            if (parent == null)
            {
                // A long id is paired with its BOID, which is looked up from the portal before the
                // zero check below runs.
                if (itemId is long l)
                {
                    parent = new AttachmentParent(new ItemUniqueId(l, portal.GetItemBOID(l)));
                    // Rejects an item id of 0, which cannot name a saved parent.
                    if (parent.UniqueId.Id == 0)
                    {
                        throw new ArgumentException("Attachment can be created only for a valid item id. Item id cannot be 0");
                    }
                }
                else if (itemId is IResolveID id)
                {
                    // A ResolveID parent carries id 0 plus the BOId and InValue of an item that
                    // the same script resolves later.
                    parent = new AttachmentParent(new ItemUniqueId(0, id.BOId, id.InValue));
                }
                else
                {
                    throw new ArgumentException(
                        "Attachment can be created only for a valid item id. Item id should either be an integer or a instance of ResolveID class");
                }
            }

            var attachmentItem = portal.Application.FileManager.AttachmentManager.CreateAttachmentItem(parent, true, itemGuid);
            var document = attachmentItem.BusinessItem as DocumentBase;
            // Strips the extension from the name. For example, "report.pdf" has Name length 10 and
            // Extension ".pdf" of length 4, so Substring(0, 6) gives "report". A file with no
            // extension has an empty Extension and keeps its whole name.
            document.Properties["Document_Name"].Value = fileInfo.Name.Substring(0, fileInfo.Name.Length - fileInfo.Extension.Length);
            document.Properties["Document_Size"].Value = fileInfo.Length;
            // The ?? only falls back on null. An empty fileExtension is stored as an empty type
            // rather than the file's own extension.
            document.Properties["Document_Type"].Value = fileExtension ?? fileInfo.Extension;
            document.Properties["Document_IsAttachment"].Value = true;
            document.Properties["Document_IsInline"].Value = isInline;
            document.SetDocument(fileInfo.FullName);
            // A userId of 0 means the attachment is owned by the current portal user.
            if (userId == 0)
            {
                userId = portal.User.ID;
            }

            document.Owner = userId;
            document.SaveAndCloseToDBScript(script);

            return document.UniqueId;
        }

        /// <summary>
        /// Unlike the item-id overload, this one takes the parent as given. It always uses the real
        /// file extension as the type and can also set a version and a link role.
        /// </summary>
        public ItemUniqueId CreateAttachment(DBScript script, CreateAttachmentParameters parameters)
        {
            var fileInfo = new FileInfo(parameters.SourceFileFullPath);
            if (!fileInfo.Exists)
            {
                throw new FileNotFoundException(parameters.SourceFileFullPath);
            }

            var attachmentItem = portal.Application.FileManager.AttachmentManager.CreateAttachmentItem(parameters.Parent, true, parameters.DocumentGuid);
            var document = attachmentItem.BusinessItem as DocumentBase;
            document.Properties["Document_Name"].Value =
                fileInfo.Name.Substring(0, fileInfo.Name.Length - fileInfo.Extension.Length);
            document.Properties["Document_Size"].Value = fileInfo.Length;
            document.Properties["Document_Type"].Value = fileInfo.Extension;
            document.Properties["Document_IsAttachment"].Value = true;
            document.Properties["Document_IsInline"].Value = parameters.IsInline;
            if (parameters.Version != null)
            {
                document.Properties["Document_Version"].Value = parameters.Version;
            }

            document.SetDocument(fileInfo.FullName);
            document.Owner = parameters.UserId == 0 ? portal.User.ID : parameters.UserId;
            document.SaveAndCloseToDBScript(script);

            // A role of 0 means no role update. The UPDATE is added after the document save, so it
            // runs later in the script. It only changes a link row that exists for this document
            // and parent at that point.
            if (parameters.DocumentRoleId != 0)
            {
                script.AddSQL(
                    string.Format(
                        @"UPDATE terpDocumentsLinks SET DocumentLink_Role_Dimension_ID = {0}
WHERE DocumentLink_Document_ID = {1}
AND DocumentLink_Item_ID = {2}",
                        parameters.DocumentRoleId,
                        ResolveID.GetResolverString(script, document.GUID),
                        parameters.Parent.UniqueId.Id == 0 ? ResolveID.GetResolverString(script, parameters.Parent.UniqueId.Guid) : parameters.Parent.UniqueId.Id.ToString()
                        ));
            }
            return document.UniqueId;
        }

        /// <summary>
        /// Writes the bytes to a file in portal.TempPath and delegates to the file overload, using
        /// documentGuid as the item guid. Note that isInline defaults to true here but false in
        /// that overload.
        /// </summary>
        public ItemUniqueId CreateAttachment(DBScript script, object itemId, string documentGuid, byte[] content, string fileExtension, long userId = 0, bool isInline = true)
        {
            // For example, guid G with extension ".pdf" gives "G.pdf", and an empty extension
            // gives just "G". The same extension is then passed on as the document type.
            var tempFilePath = Path.Combine(portal.TempPath, fileExtension.IsEmpty() ? documentGuid : documentGuid + fileExtension);
            try
            {
                File.WriteAllBytes(tempFilePath, content);
                return CreateAttachment(script, itemId, tempFilePath, userId, documentGuid, fileExtension, isInline);
            }
            catch (Exception e)
            {
                // Every failure is rethrown as FileNotFoundException wrapping the original,
                // including argument errors from parent resolution. The temporary file is removed
                // only on this failure path.
                trace.Error(e, "Failed CreateAttachment");
                if (File.Exists(tempFilePath))
                {
                    try
                    {
                        // The Normal attributes are needed first because File.Delete refuses
                        // read-only files. A failed delete is only logged, so the original error
                        // still surfaces.
                        File.SetAttributes(tempFilePath, FileAttributes.Normal);
                        File.Delete(tempFilePath);
                    }
                    catch (Exception ex)
                    {
                        trace.Error(ex, "Failed to delete temporary file");
                    }
                }

                throw new FileNotFoundException(documentGuid, e);
            }
        }

        /// <summary>
        /// Queues the document, its security relations and its links into the caller's script; the
        /// caller must execute it. Links point at the document through a ResolveID built from its
        /// unique id, so they attach to the row once the script resolves it.
        /// </summary>
        public ItemUniqueId CreateDocument(DBScript script, CreateDocumentParameters createDocumentParameters, IReadOnlyList<object> relatedItemIds)
        {
            var uniqueId = CreateDocumentViaBusinessItemInternal(script, createDocumentParameters);
            SetRelatedLinks(script, relatedItemIds, new ResolveID(uniqueId));
            return uniqueId;
        }

        /// <summary>
        /// Builds the document item from the parameters, stores the file content, and queues the
        /// save. It then queues one security relation per setting. The relations are added after
        /// the save so they follow the document row in the script.
        /// </summary>
        private ItemUniqueId CreateDocumentViaBusinessItemInternal(DBScript script, CreateDocumentParameters createDocumentParameters)
        {
            // The stopwatch is null when timing is disabled, and StopLogging ignores a null watch.
            var watch = StartLogging();
            var document = portal.CreateTypedItem<DocumentBase>(Constants.DocumentManagement.Objects.Document.Guid, true);
            document.Properties["Document_Name"].Value = createDocumentParameters.Name;
            document.Properties["Document_Type"].Value = createDocumentParameters.Type;
            document.Properties["Document_IsAttachment"].Value = false;
            document.Properties["Document_Subject"].Value = createDocumentParameters.Subject;
            document.Properties["Document_Personnel_ID"].Value = createDocumentParameters.OwnerId;
            document.Properties["Document_Language_Dimension_ID"].Value = createDocumentParameters.LanguageDimensionId;
            document.Properties["Document_SerialLetter_Status_Dimension_ID"].Value =
                createDocumentParameters.SerialLetterStatusId;
            document.Properties["Document_WordAutomationConfigurationXML"].Value =
                createDocumentParameters.SerialLetterConfig;
            document.Properties["Document_Private_Dimension_ID"].Value =
                createDocumentParameters.DocumentSecuritySettings.PrivateDimensionId;
            document.Properties["Document_Version"].Value = createDocumentParameters.DocumentVersion;
            document.Properties["Document_Description"].Value = createDocumentParameters.Description;
            document.Properties["Document_Archive"].Value = createDocumentParameters.IsInvalid;
            document.Properties["Document_Versions_AutoSave"].Value = createDocumentParameters.VersionsAutoSave;
            StopLogging(watch, "document created");
            watch = StartLogging();
            document.SetDocument(createDocumentParameters.SourceFileFullPath);
            StopLogging(watch, "document uploaded");
            document.SaveAndCloseToDBScript(script);
            watch = StartLogging();
            // SecuritySettings must not be null on this path; the remote path checks for null, but
            // this loop does not.
            foreach (var setting in createDocumentParameters.DocumentSecuritySettings.SecuritySettings)
            {
                SetSecuritySettings(document.UniqueId, setting, script);
            }

            StopLogging(watch, "document security created");
            return document.UniqueId;
        }

        /// <summary>
        /// Downloads a local copy of every source document first; ToList forces all downloads
        /// before any upload begins. The owner item is checked before each download, so closing it
        /// cancels the remaining downloads with BW2CancelledException.
        /// </summary>
        public void CreateAttachments(BusinessItem item, IEnumerable<ItemUniqueId> sourceDocuments)
        {
            // A null, unsaved (ID 0) or closed owner, or an empty source list, returns silently
            // without touching the progress bar.
            if (item == null || item.ID == 0 || item.IsClosed || sourceDocuments.IsEmpty())
            {
                return;
            }

            var sourceFileNames = sourceDocuments.Select(
                    i =>
                    {
                        if (item.IsClosed)
                        {
                            throw new BW2CancelledException("Downloading documents cancelled since the owner object has been closed");
                        }
                        var document = portal.OpenItem(i.Id, i.Boid, BusinessItem.OpenStyle.OpenReadOnly);
                        try
                        {
                            return (document as AttachmentItem).GetDocumentCopy();
                        }
                        finally
                        {
                            BusinessItem.CloseItemIfOpen(document);
                        }
                    }).ToList();
            CreateAttachments(item, sourceFileNames);
        }

        /// <summary>
        /// Each file goes into its own transactional script, which is executed immediately. Files
        /// saved before a failure or cancellation therefore stay saved. The progress bar is set to
        /// 10% once and is not advanced per file.
        /// </summary>
        public void CreateAttachments(BusinessItem item, IEnumerable<string> sourceFileNames)
        {
            if (item == null || item.ID == 0 || item.IsClosed || sourceFileNames.IsEmpty())
            {
                return;
            }

            portal.Application.ProgressBarProvider.ProgressBarVisible = true;
            portal.Application.ProgressBarProvider.ProgressBarText = item.GetCaptionByKey("UploadDocument");
            portal.Application.ProgressBarProvider.ProgressBarPercent = 10.0;
            try
            {
                foreach (var sourceFileName in sourceFileNames)
                {
                    if (item.IsClosed)
                    {
                        throw new BW2CancelledException("Uploading documents cancelled since the owner object has been closed");
                    }
                    using (var script = portal.CreateTransactionalDBScript())
                    {
                        // Passes the owner as IAttachmentParent. If the item does not implement
                        // it, the parent is null and CreateAttachment resolves it from item.ID
                        // instead.
                        CreateAttachment(script, item.ID, sourceFileName, 0, null, null, false, item as IAttachmentParent);
                        script.Execute();
                    }
                }
            }
            finally
            {
                portal.Application.ProgressBarProvider.ProgressBarVisible = false;
            }
        }

        /// <summary>
        /// Unlike CreateAttachments, this does not reject an owner with ID 0. The owner is used
        /// only for the closed check and the caption, because each copy is made independently and
        /// not linked to it.
        /// </summary>
        public void CopyDocuments(BusinessItem item, IEnumerable<ItemUniqueId> sourceDocuments)
        {
            if (item == null || item.IsClosed || sourceDocuments.IsEmpty())
            {
                return;
            }

            portal.Application.ProgressBarProvider.ProgressBarVisible = true;
            portal.Application.ProgressBarProvider.ProgressBarText = item.GetCaptionByKey("UploadDocument");
            portal.Application.ProgressBarProvider.ProgressBarPercent = 10.0;
            try
            {
                foreach (var sourceDocument in sourceDocuments)
                {
                    if (item.IsClosed)
                    {
                        throw new BW2CancelledException("Downloading documents cancelled since the owner object has been closed");
                    }
                    var document = portal.OpenItem(sourceDocument.Id, sourceDocument.Boid, BusinessItem.OpenStyle.OpenReadOnly);
                    try
                    {
                        CopyDocument(document);
                    }
                    finally
                    {
                        BusinessItem.CloseItemIfOpen(document);
                    }
                }
            }
            finally
            {
                portal.Application.ProgressBarProvider.ProgressBarVisible = false;
            }
        }

        /// <summary>
        /// Makes a new document from the source. It gets its own Guid, no lock, the current user as
        /// owner, no attachment flags or serial letter data, and a name prefixed with the
        /// translated CopyOf caption. An attachment source becomes a standalone document with
        /// default security. A regular document also gets copies of its security settings and
        /// links. All rows are written in one transaction.
        /// </summary>
        public ItemUniqueId CopyDocument(BusinessItem sourceDocument)
        {
            var item = sourceDocument.CreateItemCopy();
            try
            {
                // The copy stores its own freshly assigned GUID, so it does not share the source's
                // file identity.
                item.Properties["Document_Guid"].ManagedValue = item.GUID;
                item.Properties["Document_Lock_User_ID"].Value = null;
                item.Properties["Document_Lock_Date"].Value = null;
                item.Properties["Document_Lock_Computer"].Value = null;
                item.Properties["Document_Personnel_ID"].Value = portal.User.ID;
                item.Properties["Document_IsAttachment"].Value = null;
                item.Properties["Document_AttachmentOf_Item_ID"].Value = null;
                // For example, if the CopyOf caption is C and the source name is N, the copy is
                // named "C N".
                item.Properties["Document_Name"].Value =
                    string.Format("{0} {1}", sourceDocument.GetCaptionByKey("CopyOf"), sourceDocument.Properties["Document_Name"].Value);
                item.Properties["Document_SerialLetter_Data"].Value = null;
                item.Properties["Document_Modification_Date"].Value = DateTime.Now;

                using (var script = portal.CreateTransactionalDBScript())
                {
                    // Attachments carry no security or link rows of their own to copy, so the copy
                    // only receives the default security dimension.
                    if (sourceDocument.Properties["Document_IsAttachment"].ValueAsBoolean)
                    {
                        item.Properties["Document_Private_Dimension_ID"].Value =
                            Constants.DocumentManagement.Dimensions.GetDefaultDocumentSecurityDimensionId;
                        item.SaveAndCloseToDBScript(script);
                    }
                    else
                    {
                        item.SaveAndCloseToDBScript(script);
                        // Both queries run against the database immediately, before the script
                        // executes, and read the source's current security settings and links. The
                        // source id is a number interpolated into the SQL text.
                        var queries = new[]
                        {
                            $@"
SELECT
	[ItemSecuritySetting_ID],
	[ItemSecuritySetting_BOID]
FROM [dbo].[terpItemsSecuritySettings]
WHERE ItemSecuritySetting_Related_Item_ID = {sourceDocument.ID}",
                            $"SELECT DocumentLink_Item_ID FROM terpDocumentsLinks WHERE DocumentLink_Document_ID = {sourceDocument.ID}"
                        };
                        var newDocId = new ResolveID(item.UniqueId);
                        // The tables come back in query order: result[0] holds the security
                        // settings and result[1] holds the links.
                        var result = portal.GetTablesNoCacheUpdate(queries);
                        foreach (var setting in result[0].GetTableRows())
                        {
                            var settingId = Convert.ToInt64(setting["ItemSecuritySetting_ID"]);
                            var boid = Convert.ToInt64(setting["ItemSecuritySetting_BOID"]);
                            var settingItem = portal.OpenItem(settingId, boid, BusinessItem.OpenStyle.OpenReadOnly);
                            try
                            {
                                var newSetting = settingItem.CreateItemCopy();
                                try
                                {
                                    // The new document has no id until the script runs, so each
                                    // copied setting points at it through a ResolveID.
                                    newSetting.Properties["ItemSecuritySetting_Related_Item_ID"].Value = newDocId;
                                    newSetting.SaveAndCloseToDBScript(script);
                                }
                                finally
                                {
                                    BusinessItem.CloseItemIfOpen(newSetting);
                                }
                            }
                            finally
                            {
                                BusinessItem.CloseItemIfOpen(settingItem);
                            }
                        }
                        foreach (var link in result[1].GetTableRows())
                        {
                            // Recreates every link of the source for the copy, so the copy relates
                            // to the same items.
                            CreateLink(script, Convert.ToInt64(link["DocumentLink_Item_ID"]), newDocId);
                        }
                    }

                    script.Execute();
                }
            }
            catch
            {
                BusinessItem.CloseItemIfOpen(item);
                throw;
            }

            return item.UniqueId;
        }

        /// <summary>
        /// Shows the progress bar at 10% and picks the back end. The bar is hidden again in the
        /// finally block, even when creation throws.
        /// </summary>
        public async Task<ItemUniqueId> CreateDocumentAsync(CreateDocumentParameters createDocumentParameters, IReadOnlyList<long> relatedItemIds)
        {
            try
            {
                portal.Application.ProgressBarProvider.ProgressBarVisible = true;
                portal.Application.ProgressBarProvider.ProgressBarText = translationService.GetTranslationByKey("UploadDocument");
                portal.Application.ProgressBarProvider.ProgressBarPercent = 10.0;

                if (cPortalConnection.IsConfigured)
                {
                    return await CreateDocumentViaCPortalAsync(createDocumentParameters, relatedItemIds).ConfigureAwait(false);
                }

                using (var script = portal.CreateTransactionalDBScript())
                {
                    // The long ids are boxed to object, the form SetRelatedLinks unboxes back to
                    // long.
                    return CreateDocumentViaBusinessItem(createDocumentParameters, relatedItemIds.Select(c => (object)c).ToList());
                }
            }
            finally
            {
                portal.Application.ProgressBarProvider.ProgressBarVisible = false;
            }
        }

        /// <summary>
        /// The overload without related items leaves the progress bar alone. On the database path
        /// it executes the script and returns the real id looked up by Guid, not a placeholder.
        /// </summary>
        public async Task<ItemUniqueId> CreateDocumentAsync(CreateDocumentParameters createDocumentParameters)
        {
            if (cPortalConnection.IsConfigured)
            {
                return await CreateDocumentViaCPortalInternalAsync(createDocumentParameters).ConfigureAwait(false);
            }

            using (var script = portal.CreateTransactionalDBScript())
            {
                var uniqueId = CreateDocumentViaBusinessItemInternal(script, createDocumentParameters);
                var resultSet = script.Execute();
                var sourceDocumentId = script.GetResolvedID(resultSet, uniqueId.Guid);
                return new ItemUniqueId(sourceDocumentId, uniqueId.Boid, uniqueId.Guid);
            }
        }

        /// <summary>
        /// Converts the parameters into one upsert command and returns the id, BOID and Guid the
        /// API assigned. A null security list is sent as null. An unknown security type throws in
        /// GetSecurityItemType before any remote call, so nothing has to be deleted.
        /// </summary>
        private async Task<ItemUniqueId> CreateDocumentViaCPortalInternalAsync(CreateDocumentParameters createDocumentParameters)
        {
            List<DocumentSecurityItem> securityItems = null;
            if (createDocumentParameters.DocumentSecuritySettings.SecuritySettings != null)
            {
                securityItems = new List<DocumentSecurityItem>();
                foreach (var setting in createDocumentParameters.DocumentSecuritySettings.SecuritySettings)
                {
                    securityItems.Add(new DocumentSecurityItem
                    {
                        ItemId = (int)setting.ItemId,
                        Type = GetSecurityItemType(setting.TypeId),
                        CanWrite = setting.CanWrite,
                        CanDelete = setting.CanDelete
                    });
                }
            }

            var watch = StartLogging();

            var result = await CreateDocumentViaCPortalAsync(
                portal,
                createDocumentParameters.SourceFileFullPath,
                createDocumentParameters.SourceFileDisplayName,
                new UpsertDocumentCommand
                {
                    Name = createDocumentParameters.Name,
                    Type = createDocumentParameters.Type,
                    DocumentVersion = createDocumentParameters.DocumentVersion,
                    Subject = createDocumentParameters.Subject,
                    VersionsAutoSave = createDocumentParameters.VersionsAutoSave,
                    PrivateDimensionId = createDocumentParameters.DocumentSecuritySettings.PrivateDimensionId == 0
                                ? (int?)null
                                : (int)createDocumentParameters.DocumentSecuritySettings.PrivateDimensionId,
                    FlagDimensionId = (int)createDocumentParameters.FlagDimensionId,
                    LanguageDimensionId = (int)createDocumentParameters.LanguageDimensionId,
                    IsAttachment = false,
                    SecurityItems = securityItems,
                    SerialLetterStatusId = (int)createDocumentParameters.SerialLetterStatusId,
                    PriorityDimensionId = (int)createDocumentParameters.PriorityDimensionId,
                    Description = createDocumentParameters.Description,
                    IsInvalid = createDocumentParameters.IsInvalid
                },
                CancellationToken.None).ConfigureAwait(false);

            StopLogging(watch, "document created and uploaded");

            return result;
        }

        /// <summary>
        /// Creates and uploads the document first, then relates it to the items. The existing
        /// comment below covers the cleanup when relating fails.
        /// </summary>
        private async Task<ItemUniqueId> CreateDocumentViaCPortalAsync(CreateDocumentParameters createDocumentParameters, IReadOnlyList<long> relatedItemIds)
        {
            var createdDocument = await CreateDocumentViaCPortalInternalAsync(createDocumentParameters).ConfigureAwait(false);

            var watch = StartLogging();
            try
            {
                // An empty list skips the relation call. Convert.ToInt32 throws OverflowException
                // for ids outside the int range; that happens inside the try, so the document is
                // deleted as well.
                if (!relatedItemIds.IsEmpty())
                {
                    await CreateLinkViaCPortalAsync(relatedItemIds.Select(c => Convert.ToInt32(c)).ToList(), (int)createdDocument.Id)
                        .ConfigureAwait(false);
                }
            }
            catch (Exception ex)
            {
                // The portal created the document before the relation call, so a failed link
                // leaves a document with no relations; it is deleted permanently, bypassing the
                // recycle bin. The exception is then rethrown to the caller.
                trace.Error(ex, $"Document {createdDocument.Id} was deleted due to an error in setting related links");

                await cPortalConnection.Client.ApiV1PrimeDocumentDeleteForeverAsync(new DeleteDocumentForeverCommand
                {
                    DocumentId = (int)createdDocument.Id,
                    ByPassingRecycleBin = true
                }).ConfigureAwait(false);
                throw;
            }

            StopLogging(watch, "document links created");

            return createdDocument;
        }

        /// <summary>
        /// Writes the document, its security and its links in a single transaction. The caller
        /// therefore sees either all of them or none.
        /// </summary>
        private ItemUniqueId CreateDocumentViaBusinessItem(CreateDocumentParameters createDocumentParameters, IReadOnlyList<object> relatedItemIds)
        {
            ItemUniqueId documentUniqueId;
            using (var script = portal.CreateTransactionalDBScript())
            {
                documentUniqueId = CreateDocumentViaBusinessItemInternal(script, createDocumentParameters);

                SetRelatedLinks(script, relatedItemIds, new ResolveID(documentUniqueId));
                var resultSet = script.Execute();
                // GetResolvedID maps the Guid placeholder to the id assigned on execution. For
                // example, a document queued with id 0 and Guid G comes back with the database id,
                // keeping the same BOID and Guid.
                var sourceDocumentId = script.GetResolvedID(resultSet, documentUniqueId.Guid);
                documentUniqueId = new ItemUniqueId(sourceDocumentId, documentUniqueId.Boid, documentUniqueId.Guid);
            }

            return documentUniqueId;
        }

        /// <summary>
        /// The metadata is upserted first because the upload needs the id and Guid from the
        /// response. The upload deletes the document itself if the content cannot be stored.
        /// </summary>
        private async Task<ItemUniqueId> CreateDocumentViaCPortalAsync(
            Portal portal, string fileName, string displayFilename, UpsertDocumentCommand upsertDocument, CancellationToken cancellationToken)
        {
            var response = await cPortalConnection.Client.ApiV1PrimeDocumentUpsertDocumentAsync(upsertDocument, cancellationToken).ConfigureAwait(false);

            await UploadDocument(portal, response.Id, fileName, displayFilename, response.Guid, cancellationToken).ConfigureAwait(false);
            return new ItemUniqueId(response.Id, response.Boid, response.Guid.ToString());
        }

        /// <summary>
        /// Stages the source file under the FileObject's temporary name and streams it to the API.
        /// The staged file then replaces the local cached copy. The progress text and 80% are set
        /// only when the bar is already visible.
        /// </summary>
        private async Task UploadDocument(Portal portal, long documentId, string filename, string displayFilename, Guid documentGuid, CancellationToken cancellationToken)
        {
            string translation = translationService.GetTranslationByKey("UploadDocument");
            if (portal.Application.ProgressBarProvider.ProgressBarVisible)
            {
                portal.Application.ProgressBarProvider.ProgressBarText = translation;
                portal.Application.ProgressBarProvider.ProgressBarPercent = 80.0;
            }

            try
            {
                var fileObject = new FileObject(portal, displayFilename, documentGuid.ToString());
                var tempName = fileObject.GetLocalTempFileName(null);
                FileTools.AssertPathExists(tempName, true);
                if (File.Exists(tempName))
                {
                    // Clears the read-only flag on a leftover staging file before the copy.
                    File.SetAttributes(tempName, File.GetAttributes(tempName) & ~FileAttributes.ReadOnly);
                }
                File.Copy(filename, tempName);
                if (File.Exists(tempName))
                {
                    // The copied file can carry the source's read-only flag, which would block the
                    // later move or delete.
                    File.SetAttributes(tempName, File.GetAttributes(tempName) & ~FileAttributes.ReadOnly);
                }
                try
                {
                    using (var stream = File.OpenRead(tempName))
                    {
                        // The using block closes the stream before the file is moved below.
                        await cPortalConnection.Client.ApiV1PrimeDocumentUploadContentAsync((int)documentId, new FileParameter(stream, displayFilename), cancellationToken).ConfigureAwait(false);
                    }

                    try
                    {
                        // Caching the local copy is best effort: any failure here is swallowed, so
                        // the upload still counts as successful. In that case the staged file
                        // remains under its temporary name.
                        var localCopyPath = fileObject.GetLocalCopyFullPath();
                        if (File.Exists(localCopyPath))
                        {
                            File.SetAttributes(localCopyPath, File.GetAttributes(localCopyPath) & ~FileAttributes.ReadOnly);
                            File.SetAttributes(localCopyPath, FileAttributes.Normal);
                            File.Delete(localCopyPath);
                        }
                        FileTools.AssertPathExists(localCopyPath, true);
                        File.Move(tempName, localCopyPath);
                    }
                    catch
                    {
                        // ignored
                    }
                }
                catch (Exception)
                {
                    // Removes the staged file after a failed upload, ignores any failure to delete
                    // it, and rethrows to the outer handler.
                    if (File.Exists(tempName))
                    {
                        try
                        {
                            File.Delete(tempName);
                        }
                        catch
                        {
                            // ignored
                        }
                    }

                    throw;
                }
            }
            catch (Exception ex)
            {
                // Any failure after the upsert leaves a document without content, so it is deleted
                // permanently, bypassing the recycle bin. If this delete call throws, its
                // exception replaces the original one.
                trace.Error(ex, $"Document {documentId} was deleted due to a uploading error");

                await cPortalConnection.Client.ApiV1PrimeDocumentDeleteForeverAsync(new DeleteDocumentForeverCommand
                {
                    DocumentId = (int)documentId,
                    ByPassingRecycleBin = true
                }).ConfigureAwait(false);
                throw;
            }
        }

        /// <summary>
        /// Counts attachment documents that no live owner references and reports them through the
        /// given trace source. Returns true when there are none. It queries the portal passed in,
        /// not the service's own portal.
        /// </summary>
        public bool ValidateAttachments(Portal portal, TraceSource traceSource)
        {
            // The value is interpolated straight into the SQL text below.
            var queryParams = new
            {
                InvalidPersonalDocument = Constants.Activities.Dimensions.EmailFolderArchive.Id
            };

            // Each joined row scores 1 only if it references an item, an activity's embedded
            // pictures, a template or an accounting source document, and its activity folder is
            // not the archive dimension. Because AND binds tighter than OR, a row in that folder
            // scores 0 even when it is referenced. A document whose rows sum to 0 is orphaned. The
            // size sum is in megabytes; for example, 1048576 + 2097152 + 524288 bytes gives
            // 3670016 / 1048576 = 3.5.
            var query = $@"
SELECT
	COUNT(r.[Document_ID]) AS CountOfDocuments,
	MAX(r.[Document_Creation_Date]) AS MaxCreationDate,
	SUM(CAST(r.[Document_Size] AS decimal)) / (1024 * 1024) AS SumOfSize
FROM (
	SELECT [Document_ID], [Document_Creation_Date], [Document_Size]
	FROM [terpDocuments] d
	LEFT JOIN [terpDocumentsLinks] l ON l.[DocumentLink_Document_ID] = d.[Document_ID]
	LEFT JOIN [tbw2Items] i ON i.[Item_ID] = l.[DocumentLink_Item_ID]
	LEFT JOIN [terpActivities] a ON a.[Activity_ID] = i.[Item_ID]
	LEFT JOIN [terpActivities] ae ON ae.[Activity_EmbeddedPictures_Document_ID] = d.[Document_ID]
	LEFT JOIN [terpActivitiesTemplates] tat ON tat.[ActivityTemplate_EmbeddedPictures_Document_ID] = d.[Document_ID]
	LEFT JOIN [terpAccountingSourceDocuments] asd ON asd.[AccountingSourceDocument_Document_ID] = d.[Document_ID]
	WHERE
		d.[Document_IsAttachment] = 1
	GROUP BY d.[Document_ID], d.[Document_Creation_Date], d.[Document_Size]
	HAVING
		SUM(
			CASE
				WHEN
					i.[Item_ID] IS NULL AND
					ae.[Activity_ID] IS NULL AND
					tat.[ActivityTemplate_ID] IS NULL AND
					asd.[AccountingSourceDocument_ID] IS NULL OR
					ISNULL(a.[Activity_Folder_Dimension_ID], ae.[Activity_Folder_Dimension_ID]) = {queryParams.InvalidPersonalDocument}
                THEN 0
				ELSE 1
			END) = 0
	) r";
            var row = portal.GetSQLTableRow(query);
            var count = Convert.ToInt32(row[0]);
            // With no orphans, COUNT is 0 while MAX and SUM are null. Returning here keeps those
            // nulls from reaching the conversions below.
            if (count <= 0)
            {
                return true;
            }
            var maxCreationDate = Convert.ToDateTime(row[1]);
            var sumOfSize = Convert.ToDecimal(row[2]);
            traceSource.Error(
                $"Found {count} orphan attachments. Newest attachment created on {maxCreationDate:o}, total size [MB]: {sumOfSize}");
            return false;
        }

        /// <summary>
        /// Creates the document with its links, places the template file where a checkout is
        /// expected, and opens the document for editing. These awaits keep the caller's
        /// synchronization context, unlike the ConfigureAwait(false) calls elsewhere in the class.
        /// </summary>
        public async Task<ItemUniqueId> CreateDocumentFromTemplateAsync(CreateDocumentParameters createDocumentParameters, IReadOnlyList<long> relatedItemIds)
        {
            var watch = StartLogging();
            var uniqueId = await CreateDocumentAsync(createDocumentParameters, relatedItemIds);
            StopLogging(watch, "document created");

            watch = StartLogging();
            var fileObject = new FileObject(portal, createDocumentParameters.SourceFileDisplayName, uniqueId.Guid);
            var tempFilePath = fileObject.GetLocalCheckoutFileName();
            // When the source is not already the checkout file, it is copied there so the editor
            // finds it locally. The directory is created if needed and the read-only flag is
            // cleared. Any failure is ignored, and the document is still opened.
            if (createDocumentParameters.SourceFileFullPath != tempFilePath)
            {
                try
                {
                    Directory.CreateDirectory(fileObject.GetLocalCheckoutPath());
                    File.Copy(createDocumentParameters.SourceFileFullPath, tempFilePath);
                    new FileInfo(tempFilePath).Attributes &= ~FileAttributes.ReadOnly;
                }
                catch
                {
                    // ignored
                }
            }

            // Posts an update event for the new document; a failure is only logged and does not
            // stop the edit.
            RaiseRefreshCount(uniqueId);

            if (portal.Application.ProgressBarProvider.ProgressBarVisible)
            {
                portal.Application.ProgressBarProvider.ProgressBarText = translationService.GetTranslationByKey("EditDocument");
                portal.Application.ProgressBarProvider.ProgressBarPercent = 90.0;
            }

            if (cPortalConnection.IsConfigured)
            {
                // The remote path loads the document model and refreshes detached serial letter
                // data from the checkout file. It then checks file access, checks the document out
                // to this machine name, fetches the file through the file service, and opens it
                // for editing.
                var documentModel = new DocumentModel(portal, uniqueId.Id);
                await documentModel.LoadDocument();

                if (documentModel.IsSerialLetterDetached())
                {
                    await serialLetterDocumentService.Value.RefreshSerialLetterDataAsync(documentModel.Id, fileObject.GetLocalCheckoutFileName());
                }

                FileHelper.CheckAccess(documentModel.DisplayFilename, portal, translationService);
                await cPortalConnection.Client.ApiV1PrimeDocumentCheckoutDocumentAsync(new CheckoutDocumentCommand
                {
                    DocumentId = (int)documentModel.Id,
                    Computer = Environment.MachineName
                }, CancellationToken.None);
                var documentFileName = await this.fileService.Value.Get(documentModel, CancellationToken.None);
                FileHelper.OpenDocumentForEdit(documentFileName, portal, documentModel.IsSerialLetter());
            }
            else
            {
                // The database path opens the document for write, refreshes detached serial letter
                // data, and starts editing. The item is closed in finally whether editing started
                // or not.
                var documentBusinessItem = portal.OpenTypedItem<DocumentBase>(uniqueId, BusinessItem.OpenStyle.OpenForWrite);
                try
                {
                    if (documentBusinessItem.IsSerialLetterDetached())
                    {
                        await documentBusinessItem.RefreshSerialLetterData();
                    }

                    documentBusinessItem.EditDocument();
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(documentBusinessItem);
                }
            }

            StopLogging(watch, "document opened for edit");

            return uniqueId;
        }

        /// <summary>
        /// Runs in its own transaction, separate from the one that created the document. Exceptions
        /// are logged and swallowed, so a failed event never fails document creation.
        /// </summary>
        private void RaiseRefreshCount(ItemUniqueId uniqueId)
        {
            try
            {
                using (var script = portal.CreateTransactionalDBScript())
                {
                    portal.PostServerEvent(
                        script,
                        ServerEventEnum.UpdateEvent,
                        uniqueId.Id,
                        uniqueId.Boid,
                        portal.User.ID,
                        long.MaxValue, string.Empty, string.Empty
                        );
                    script.Execute();
                }
            }
            catch (Exception ex)
            {
                trace.Error(ex, "Failed to post event to refresh attachment count");
            }
        }

        /// <summary>
        /// ResolveID entries always get a link. Any other non-null entry is unboxed to long, and
        /// entries that are 0 or null are skipped. A boxed value of another type, such as int,
        /// throws InvalidCastException. Duplicate ids are not removed and each one produces a link.
        /// </summary>
        private void SetRelatedLinks(DBScript dbs, IReadOnlyList<object> relatedItemIds, object documentId)
        {
            foreach (var itemId in relatedItemIds)
            {
                if (itemId is ResolveID || (itemId != null && (long)itemId != 0))
                {
                    CreateLink(dbs, itemId, documentId);
                }
            }
        }

        /// <summary>
        /// Queues one security relation pointing at the document through a ResolveID, copying the
        /// setting's BOID, item id, type and permission flags.
        /// </summary>
        private void SetSecuritySettings(ItemUniqueId documentId, ItemSecuritySetting itemSecuritySetting, DBScript dbs)
        {
            var securitySetting = portal.CreateItem(Constants.DocumentManagement.Objects.DocumentSecurityRelation.Guid, false);
            securitySetting.Properties["ItemSecuritySetting_Related_Item_ID"].Value = new ResolveID(documentId, true);
            securitySetting.Properties["ItemSecuritySetting_Item_BOID"].Value = itemSecuritySetting.ItemBOID;
            securitySetting.Properties["ItemSecuritySetting_Item_ID"].Value = itemSecuritySetting.ItemId;
            securitySetting.Properties["ItemSecuritySetting_Type_Dimension_ID"].Value = itemSecuritySetting.TypeId;
            securitySetting.Properties["ItemSecuritySetting_CanWrite"].Value = itemSecuritySetting.CanWrite;
            securitySetting.Properties["ItemSecuritySetting_CanDelete"].Value = itemSecuritySetting.CanDelete;
            securitySetting.SaveAndCloseToDBScript(dbs);
        }

        /// <summary>
        /// Maps the three known security dimension ids to the API enum. Any other id throws
        /// ArgumentException.
        /// </summary>
        private DocumentSecurityItemType GetSecurityItemType(long securityTypeId)
        {
            if (securityTypeId == Constants.DocumentManagement.Dimensions.DocumentPersonnelSecuritySetting.Id)
            {
                return DocumentSecurityItemType.Personnel;
            }

            if (securityTypeId == Constants.DocumentManagement.Dimensions.DocumentTeamSecuritySetting.Id)
            {
                return DocumentSecurityItemType.Team;
            }

            if (securityTypeId == Constants.DocumentManagement.Dimensions.DocumentProjectSecuritySetting.Id)
            {
                return DocumentSecurityItemType.Project;
            }

            throw new ArgumentException($"Can not find document security type for id: {securityTypeId}");
        }

        /// <summary>
        /// Timing is collected only while the static Portal.LogGetTables flag is set at the moment
        /// a measurement starts.
        /// </summary>
        private Stopwatch StartLogging()
        {
            if (!Portal.LogGetTables)
            {
                return null;
            }

            return Stopwatch.StartNew();
        }

        /// <summary>
        /// ElapsedMilliseconds is cast to int for the log call.
        /// </summary>
        private void StopLogging(Stopwatch watch, string message)
        {
            if (watch != null)
            {
                watch.Stop();
                portal.Trace.LogTiming(message, (int)watch.ElapsedMilliseconds);
            }
        }
        /// <summary>
        /// Picks the default security source by back end: the remote API's default when configured,
        /// otherwise the registry.
        /// </summary>
        public DocumentSecuritySettings GetNewDocumentDefaultSecuritySettings()
        {
            if (cPortalConnection.IsConfigured)
            {
                return GetNewDocumentDefaultSecuritySettingsViaCPortal();
            }

            return GetNewDocumentDefaultSecuritySettingsViaBusinessItem();
        }

        /// <summary>
        /// Blocks on the async call with GetAwaiter().GetResult(). ConfigureAwait(false) means the
        /// continuation does not need the caller's context. The Guid is compared as a string, so
        /// the constants must match Guid.ToString's lowercase hyphenated form exactly.
        /// </summary>
        private DocumentSecuritySettings GetNewDocumentDefaultSecuritySettingsViaCPortal()
        {
            var result = new DocumentSecuritySettings();

            var securitySettings = cPortalConnection.Client.ApiV1PrimeDocumentGetPrimeDocumentDefaultSecurityAsync().ConfigureAwait(false).GetAwaiter().GetResult();
            var securityGuid = securitySettings.SecurityDimensionId.ToString();
            if (securityGuid == Constants.DocumentManagement.Dimensions.DocumentSecurityPublic.Guid)
            {
                result.SetSecurity(Constants.DocumentManagement.Dimensions.DocumentSecurityPublic.Id);
                return result;
            }

            if (securityGuid == Constants.DocumentManagement.Dimensions.DocumentSecurityCustom.Guid)
            {
                // User ids become personnel settings and team ids become team settings. Both are
                // passed together as the custom security.
                var userSettings = securitySettings.UserIds.Select(id => new ItemSecuritySetting { ItemId = id, TypeId = Constants.DocumentManagement.Dimensions.DocumentPersonnelSecuritySetting.Id });
                var teamSettings = securitySettings.TeamIds.Select(id => new ItemSecuritySetting { ItemId = id, TypeId = Constants.DocumentManagement.Dimensions.DocumentTeamSecuritySetting.Id });

                result.SetSecurity(Constants.DocumentManagement.Dimensions.DocumentSecurityCustom.Id, userSettings.Concat(teamSettings));
                return result;
            }

            // Any security id other than public or custom falls back to private.
            result.SetSecurity(Constants.DocumentManagement.Dimensions.DocumentSecurityPrivate.Id);

            return result;
        }

        /// <summary>
        /// Uses the registry default unless public security is both prohibited and the default. In
        /// that case it logs a warning and uses private.
        /// </summary>
        private DocumentSecuritySettings GetNewDocumentDefaultSecuritySettingsViaBusinessItem()
        {
            var newDocumentSecurity = new DocumentSecuritySettings();

            if (Constants.DocumentManagement.Registry.ProhibitPublicSecurity.Value
                && Constants.DocumentManagement.Registry.DefaultDocumentSecurity.ValueId == Constants.DocumentManagement.Dimensions.DocumentSecurityPublic.Id)
            {
                trace.Warning("Incompatible security settings for the document wizard in the registry: public security is prohibited and used as default");
                newDocumentSecurity.SetSecurity(Constants.DocumentManagement.Dimensions.DocumentSecurityPrivate.Id);
                return newDocumentSecurity;
            }

            newDocumentSecurity.SetSecurity(Constants.DocumentManagement.Registry.DefaultDocumentSecurity.ValueId);
            return newDocumentSecurity;
        }

        /// <summary>
        /// Builds the new document's security from the registry, falling back to private. It then
        /// creates the document related to the items that the relation policy returns for the
        /// attachment's id. This overwrites the caller's parameters object.
        /// </summary>
        public async Task<ItemUniqueId> SaveAttachmentAsDocumentAsync(CreateDocumentParameters createDocumentParameters, ItemUniqueId attachmentUniqueId)
        {
            long privateSecuritySettingsId = Constants.DocumentManagement.Dimensions.DocumentSecurityPrivate.Id;

            // A registry value of 0 means no configured default, so private security is kept.
            if (Constants.DocumentManagement.Registry.DefaultSecurityForDocumentsCreatedFromAttachments.ValueId != 0)
            {
                privateSecuritySettingsId = Constants.DocumentManagement.Registry.DefaultSecurityForDocumentsCreatedFromAttachments.ValueId;
            }

            var attachmentsRelationPolicy = ContainerFactory.GetItem<IAttachmentsRelationPolicy>();
            var securitySettings = new DocumentSecuritySettings();
            // These settings replace whatever security createDocumentParameters already holds.
            securitySettings.SetSecurity(privateSecuritySettingsId);
            createDocumentParameters.DocumentSecuritySettings = securitySettings;

            return await CreateDocumentAsync(createDocumentParameters, attachmentsRelationPolicy.GetDocumentRelationsIdByOwnerType(attachmentUniqueId.Id)).ConfigureAwait(false);
        }

        /// <summary>
        /// Returns the path of a local copy of the document. The remote path goes through the file
        /// service. The database path opens the document read-only under the Document object id and
        /// closes it in finally.
        /// </summary>
        public async Task<string> GetDocumentCopyPathAsync(long documentId)
        {
            if (cPortalConnection.IsConfigured)
            {
                var document = new DocumentModel(this.portal, documentId);
                await document.LoadDocument();
                return await fileService.Value.GetCopy(document, CancellationToken.None);
            }

            var item = this.portal.OpenTypedItem<DocumentBase>(documentId, Constants.DocumentManagement.Objects.Document.Id, BusinessItem.OpenStyle.OpenReadOnly);
            try
            {
                return item.GetDocumentCopy();
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(item);
            }
        }
    }
}
