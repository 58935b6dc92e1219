using System;
using System.Diagnostics;
using System.IO;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.Documents;
using Nortavex.CPortalIntegration;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.CRM.Documents
{
    /// <summary>
    /// Service encapsulating operations related to the archive of the documents
    /// </summary>
    public class DocumentArchivingService
    {
        /// <summary>
        /// Trace source definition to support diagnostics
        /// </summary>
        private static readonly TraceSource ts = new TraceSource("LegacyTraceSource");

        private readonly Portal portal;

        private readonly ICPortalConnection cPortalConnection = Nortavex.ContainerFactory.GetItem<ICPortalConnection>();

        /// <inheritdoc />
        public DocumentArchivingService(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Restores a document from an archive
        /// If a portal has CPortal connection configured, the restoring will be executed in the CPortal process
        /// </summary>
        /// <param name="documentId">Id of the document</param>
        /// <param name="documentBOID">BOID of a document</param>
        /// <param name="userId">User id, which executed the restoring</param>
        public void RestoreDocument(string serverArchivePath, long documentId, long documentBOID, long userId)
        {
            // Like ArchiveDocument, this waits synchronously for CPortal so restore errors there
            // reach this caller.
            if (cPortalConnection.IsConfigured)
            {
                cPortalConnection.Client.ApiV1PrimeDocumentRestoreFromArchiveAsync(
                    new RestoreFromArchiveDocumentCommand { DocumentId = (int)documentId })
                    .ConfigureAwait(false).GetAwaiter().GetResult();
            }
            else
            {
                RestoreDocumentViaBusinessItem(serverArchivePath, documentId, documentBOID, userId);
            }
        }

        /// <summary>
        /// Restoring through the business item
        /// </summary>
        /// <param name="documentId">Id of the document</param>
        /// <param name="documentBOID">BOID of a document</param>
        /// <param name="userId">User id, which executed the restoring</param>
        private void RestoreDocumentViaBusinessItem(string serverArchivePath, long documentId, long documentBOID, long userId)
        {
            DocumentBase documentItem = null;
            try
            {
                documentItem = portal.OpenTypedItem<DocumentBase>(documentId, documentBOID,
                    BusinessItem.OpenStyle.OpenForWrite);
                var documentArchiveFilePath = this.GetArchivedDocumentPath(serverArchivePath, documentItem.GUID, documentItem.Extension);

                var documentArchiveFilePathBasePath = Path.GetDirectoryName(documentArchiveFilePath);
                // Aborts before any database change when the main archived file is missing.
                if(!File.Exists(documentArchiveFilePath))
                {
                    throw new InvalidOperationException("Document does not exist in the archive at the following location: " + documentArchiveFilePath);
                }

                //since we will update database, we need to save protocol as well
                SaveDocumentProtocol(documentItem, userId, DocumentActionType.RestoreArchieve);

                // Selects only versions whose data row is gone, i.e. versions whose content was
                // moved to the archive.
                var versions = portal.GetTable(
                    $@" SELECT Item_Guid
                FROM terpDocumentsVersions 
                JOIN tbw2Items on Item_ID = DocumentVersion_ID 
                LEFT JOIN terpDocumentsVersionsData on DocumentVersionData_DocumentVersion_Guid = Item_Guid 
                WHERE DocumentVersion_Document_ID = {documentId}
                AND DocumentVersionData_DocumentVersion_Guid IS NULL");

                // Slot 0 holds the main file and slot i+1 the file of version i; slots stay null
                // for versions with no archived file.
                var archivedVersionsFiles = new string[versions.RowCount + 1];
                archivedVersionsFiles[0] = documentArchiveFilePath;
                for (int i = 0; i < versions.RowCount; i++)
                {
                    var versionGuid = versions.GetValueAsString(i, "Item_Guid");
                    var archivedVersionPath = Path.Combine(documentArchiveFilePathBasePath,
                        $"{documentItem.GUID}_{versionGuid}{documentItem.Extension}");

                    if (File.Exists(archivedVersionPath))
                    {
                        // Each version is put back as the current file and then snapshotted as a
                        // version in its own transaction, before the main file is restored last as
                        // current.
                        using (var dbScript = portal.CreateTransactionalDBScript())
                        {
                            portal.FileServer.PutDBFile(documentItem.GUID, documentItem.Extension, archivedVersionPath,
                                documentItem.Properties["Document_IsAttachment"].ValueAsBoolean, dbScript);
                            portal.FileServer.CreateDBFileVersion(documentItem.GUID, versionGuid, dbScript);
                            archivedVersionsFiles[i + 1] = archivedVersionPath;
                            dbScript.Execute();
                        }
                    }
                }

                //everything is on it's place so we can update db and restore document file and versions
                using (var dbScript = portal.CreateTransactionalDBScript())
                {
                    portal.FileServer.PutDBFile(documentItem.GUID, documentItem.Extension, documentArchiveFilePath,
                        documentItem.Properties["Document_IsAttachment"].ValueAsBoolean, dbScript);

                    documentItem.Properties["Document_IsArchived"].Value = false;
                    documentItem.SaveAndCloseToDBScript(dbScript, false);

                    dbScript.Execute();
                }

                //Validation or whether the document has been retored correctly. The validation is executed to minimalize a chance to restore and archive several times (to avoid errors after several restore-archive operations).
                try
                {
                    try
                    {
                        documentItem = portal.OpenTypedItem<DocumentBase>(documentId, documentBOID, BusinessItem.OpenStyle.Normal);
                        // Hash comparison of the restored copy against the archive file decides
                        // whether the archive files may be deleted.
                        var documentCopyPathAfterRestore = documentItem.GetDocumentCopy(); //the GetDocumentCopy queries the document-file from fileserver to hard-drive
                        // The copy may be read-only; clearing the flag lets the later directory
                        // delete succeed.
                        File.SetAttributes(documentCopyPathAfterRestore, File.GetAttributes(documentCopyPathAfterRestore) & ~FileAttributes.ReadOnly);
                        var documentArchivedHash = DocumentAttachmentManager.GetDocumentHash(documentArchiveFilePath);
                        var documentCopyHash = DocumentAttachmentManager.GetDocumentHash(documentCopyPathAfterRestore);
                        if (documentCopyHash != documentArchivedHash)
                        {
                            throw new InvalidOperationException($"DocumentHash of the archived file does not match DocumentHash of the restored document. Document: {documentCopyHash}, archived: {documentArchivedHash}. Document file(s) will not be deleted from the archive.");
                        }
                        else
                        {
                            //Delete the document at the temporary directory if the hashes match.
                            Directory.Delete(documentItem.GetLocalCopyPath(), true);
                        }
                    }
                    catch (Exception exception)
                    {
                        ts.Error1(exception, "Validation of the restored document failed. Document file(s) will not be deleted from the archive.");
                        throw;
                    }
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(documentItem);
                }

                //since everything went fine, we can delete files from the archive.
                //We don't interrupt the restoring, if we cannot remove archived files. It's pretty much a house-keeping operation.
                foreach (var archivedVersionsFile in archivedVersionsFiles)
                {
                    // Null slots and already missing files are skipped, so the loop never fails on
                    // versions without an archived file.
                    if (File.Exists(archivedVersionsFile))
                    {
                        File.SetAttributes(archivedVersionsFile,File.GetAttributes(archivedVersionsFile) & ~FileAttributes.ReadOnly);
                        File.Delete(archivedVersionsFile);
                    }
                }
            }
            catch (Exception ex)
            {
                var documentName = string.Empty;
                if (documentItem != null)
                    documentName = documentItem.Name + documentItem.Extension;
                ts.Error1(ex, $"Restore failed for document [{documentName}] / [{documentId}]", this);
                throw;
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(documentItem);
            }
        }


        /// <summary>
        /// Removes document from a default path and moves it to an archive path
        /// If a portal has CPortal connection configured, the archiving will be executed in the CPortal process
        /// </summary>
        /// <param name="userId">User id which executed the archiving</param>
        public void ArchiveDocument(string serverArchivePath, long documentId, long documentBoid, long userId)
        {
            // Like RestoreDocument, this waits synchronously for CPortal so errors surface here.
            if (cPortalConnection.IsConfigured)
            {
                cPortalConnection.Client
                    .ApiV1PrimeDocumentSendToArchiveAsync(new SendToArchiveDocumentCommand { DocumentId = (int)documentId })
                    .ConfigureAwait(false).GetAwaiter().GetResult();
            }
            else
            {
                ArchiveDocumentViaBusinessItem(serverArchivePath, documentId, documentBoid, userId);
            }
        }

        /// <summary>
        /// Archiving through the business item
        /// </summary>
        /// <param name="userId">User id which executed the archiving</param>
        private void ArchiveDocumentViaBusinessItem(string serverArchivePath, long documentId, long documentBoid, long userId)
        {
            DocumentBase documentItem = null;
            string documentArchiveFilePathBasePath = null;
            try
            {
                documentItem = portal.OpenTypedItem<DocumentBase>(documentId, documentBoid,
                    BusinessItem.OpenStyle.OpenForWrite);

                // Inline, already archived and web-active documents are refused before anything is
                // logged or moved.
                if (documentItem.Properties["Document_IsInline"].ValueAsBoolean)
                {
                    throw new InvalidOperationException($"Document is an inline attachments: id = {documentId}. Aborting achiving of the document....");
                }

                if (documentItem.IsArchived)
                {
                    throw new InvalidOperationException($"Document is already archived: id = {documentId}. Aborting achiving of the document....");
                }

                if (documentItem.IsWebActive)
                {
                    throw new InvalidOperationException($"Document is web active: id = {documentId}. Aborting achiving of the document....");
                }

                SaveDocumentProtocol(documentItem, userId, DocumentActionType.Archieve);

                var localCopyPath = documentItem.GetLocalCopyPath();
                // The file server copy is written to a local temporary directory that is later
                // moved from and deleted.
                var localCopyDocumentPath = documentItem.GetDocumentCopy(); //this queried file from the fileserver to the local temporary directory.
                var documentArchiveFilePath = GetArchivedDocumentPath(serverArchivePath, documentItem.GUID, documentItem.Extension);
                documentArchiveFilePathBasePath = Path.GetDirectoryName(documentArchiveFilePath);

                if (File.Exists(localCopyDocumentPath))
                {
                    File.SetAttributes(localCopyDocumentPath,File.GetAttributes(localCopyDocumentPath) & ~FileAttributes.ReadOnly);
                }
                else
                {
                    throw new DocumentArchivingException("Document copy has not been created at the following location: " + localCopyDocumentPath + ". Aborting achiving of a document....");
                }

                if (!Directory.Exists(documentArchiveFilePathBasePath))
                {
                    Directory.CreateDirectory(documentArchiveFilePathBasePath);
                }

                // Refuses to overwrite an existing archive file, which would otherwise lose a
                // previous archive.
                if (File.Exists(documentArchiveFilePath))
                {
                    throw new DocumentArchivingException("A Document-file already exists at the archive location: " + documentArchiveFilePath + ". Aborting achiving of a document....");
                }

                File.Move(localCopyDocumentPath, documentArchiveFilePath);

                //check sizes of the files
                var documentArchiveFileInfo = new FileInfo(documentArchiveFilePath);
                var fileSize = documentArchiveFileInfo.Length;
                var fileSizeInDatabase = documentItem.Properties["Document_Size"].ValueAsInt64;
                // The moved file must match the stored size; a mismatch triggers cleanup of the
                // archive files in the catch block.
                if (fileSizeInDatabase != fileSize)
                {
                    throw new DocumentArchivingException($"An archived document-file has a different size of {fileSize} bytes than the original document {fileSizeInDatabase} bytes: {documentArchiveFilePath}. Aborting achiving of a document....");
                }

                //All went right, so we can remove local directory with the document.
                Directory.Delete(localCopyPath, true);

                //Export archived versions
                var versions = portal.GetTable(
                $@" SELECT DocumentVersionData_DocumentVersion_Guid
                FROM terpDocumentsVersionsData
                WHERE DocumentVersionData_Document_Guid = '{documentItem.GUID.Replace("'", "''")}'");

                for (int i = 0; i < versions.RowCount; i++)
                {
                    var versionGuid = versions.GetValueAsString(i, "DocumentVersionData_DocumentVersion_Guid");
                    var archivedVersionPath = Path.Combine(documentArchiveFilePathBasePath, $"{documentItem.GUID}_{versionGuid}{documentItem.Extension}");
                    // Version files are exported before the database is changed, so a failure here
                    // leaves the document unarchived.
                    portal.FileServer.GetDBFileVersion(versionGuid, archivedVersionPath);
                }

                //And now, we can remove files from the fileserver and from the database
                using (var dbScript = portal.CreateTransactionalDBScript())
                {
                    // The flag and file deletion commit together; version data is deleted only
                    // afterwards, outside that transaction.
                    documentItem.Properties["Document_IsArchived"].Value = true;
                    documentItem.SaveAndCloseToDBScript(dbScript, false);
                    portal.FileServer.DeleteDBFile(documentItem.GUID, dbScript);
                    dbScript.Execute();
                }

                for (int i = 0; i < versions.RowCount; i++)
                {
                    var versionGuid = versions.GetValueAsString(i, "DocumentVersionData_DocumentVersion_Guid");
                    portal.FileServer.DeleteDBFileVersion(versionGuid);
                }
            }
            catch
            {
                //in case of exception, we will try to remove all temporary archived files
                if (!string.IsNullOrEmpty(documentArchiveFilePathBasePath))
                {
                    try
                    {
                        var info = new DirectoryInfo(documentArchiveFilePathBasePath);
                        if (info.Exists)
                        {
                            var files = info.GetFiles(documentItem.GUID + "*");
                            if (files != null && files.Length > 0)
                            {
                                ts.Error1($"Deleting of the archived document files after an error. {files.Length} files will be deleted....");

                                foreach (var fileInfo in files)
                                {
                                    fileInfo.Delete();
                                }
                            }
                        }
                    }
                    catch (Exception)
                    {
                        //skip any exceptions while removing DBArchive
                    }
                }
                // Cleanup errors are swallowed so the original exception is the one rethrown.
                throw;
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(documentItem);
            }
        }

        /// <summary>
        /// Return the full path of the archived document.
        /// </summary>
        public string GetArchivedDocumentPath(string exportPath, string itemGuid, string itemExtension)
        {
            //Checks
            if (string.IsNullOrEmpty(itemGuid))
            {
                throw new ArgumentException("Document guid cannot be null in order to get item path in the archive.");
            }

            //Process
            var subPath1 = itemGuid.Substring(0, 2);
            var subPath2 = itemGuid.Substring(2, 1);

            var documentArchiveFilePath = Path.Combine(exportPath, $"{subPath1}{Path.DirectorySeparatorChar}{subPath2}{Path.DirectorySeparatorChar}{itemGuid}{itemExtension}");
            return documentArchiveFilePath;
        }

        /// <summary>
        /// Written in its own call, not in the later database script, so the log entry remains even
        /// if the operation then fails.
        /// </summary>
        private void SaveDocumentProtocol(DocumentBase documentItem, long userId, DocumentActionType actionType)
        {
            var documentProtocol = new DocumentProtocol
            {
                DocumentId = documentItem.ID,
                DocumentActionType = actionType,
                IsAttachment = documentItem.IsAttachment,
                IsAccountingSourceDocument = documentItem.IsAccountingSourceDocument,
                UserId = userId
            };

            ContainerFactory.GetItem<IDocumentProtocolLogService>().SaveLog(documentProtocol);
        }
    }
}
