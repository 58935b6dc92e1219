using System;
using System.Collections.Generic;
using System.Diagnostics.PerformanceData;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Nortavex.ObjectModel;
using System.Threading.Tasks;

namespace Nortavex.Business.CRM.Documents
{
    /// <summary>
    /// Contains methods which work with attachments and documents
    /// </summary>
    public interface IDocumentService
    {
        /// <summary>
        /// Creates a link between document and item the <paramref name="itemId"/> - the id of the item to bind with;
        /// <paramref name="documentId"/> - a document id.
        /// </summary>
        ItemUniqueId CreateLink(DBScript script, object itemId, object documentId);

        /// <summary>
        /// Creates an attachment from the given parameters.
        /// </summary>
        /// <returns>Attachment unique id.</returns>
        ItemUniqueId CreateAttachment(DBScript script, CreateAttachmentParameters parameters);

        /// <summary>
        /// Creates the attachment. Requires ItemsProperties collection with the given ItemGuid to be marked as 
        /// IsAttachmentsAllowed = true
        /// </summary>
        /// <param name="script">Database script</param>
        /// <param name="fileName">Full path to the file.</param>
        /// <param name="itemId">Item's Id the new attachment will attach to.</param>
        /// <param name="userId">User's id that creates the new attachment.</param>
        /// <param name="itemGuid">The item GUID.</param>
        /// <param name="fileExtension">The file extension.</param>
        /// <param name="isInline">if set to <c>true</c> the attachment is inline image.</param>
        /// <param name="parent">The design item identity.</param>
        /// <returns>Attachment unique id.</returns>
        /// <exception cref="ArgumentNullException"><c>script</c> or <c>itemId</c> or <c>fileName</c> is null or empty.</exception>
        /// <exception cref="ArgumentException">Item with the given <c>itemId</c> is not found.</exception>
        [Obsolete("Replaced with CreateAttachment(CreateAttachmentParameters)")]
        ItemUniqueId CreateAttachment(DBScript script, object itemId, string fileName, long userId = 0, string itemGuid = null,
            string fileExtension = null, bool isInline = false, IAttachmentParent parent = null);

        /// <summary>
        /// Creates the attachment from byte array content.
        /// </summary>
        /// <param name="script">Database script</param>
        /// <param name="itemId">Item's Id the new attachment will attach to.</param>
        /// <param name="documentGuid">The GUID of the document item (bi.ItemGuid)</param>
        /// <param name="content">The content.</param>
        /// <param name="fileExtension">The file extension.</param>
        /// <param name="userId">User's id that creates the new attachment.</param>
        /// <param name="isInline">if set to <c>true</c> [is inline].</param>
        /// <returns>Attachment unique id.</returns>
        /// <exception cref="ArgumentNullException"><c>script</c> or <c>itemId</c> or <c>itemGuid</c> or <c>content</c> is null or empty or zero length.</exception>
        /// <exception cref="ArgumentException">Item with the given <c>itemId</c> is not found or <c>itemId</c> has the wrong type.</exception>
        ItemUniqueId CreateAttachment(DBScript script, object itemId, string documentGuid, byte[] content,
             string fileExtension, long userId = 0, bool isInline = true);

        /// <summary>
        /// Creates new document from a source file located in specified directory
        /// </summary>
        [Obsolete("This method is still used in customizations for creating documents during import")]
        ItemUniqueId CreateDocument(DBScript script, CreateDocumentParameters createDocumentParameters, IReadOnlyList<object> relatedItemIds);

        /// <summary>
        /// Creates new document asynchronously
        /// </summary>
        /// <param name="createDocumentParameters">
        /// <see cref="CreateDocumentParameters"/>
        /// </param>
        /// <param name="relatedItemIds"></param>
        /// <returns>
        /// <see cref="Task{Nortavex.ObjectModel.ItemUniqueId}"/>
        /// </returns>
        Task<ItemUniqueId> CreateDocumentAsync(CreateDocumentParameters createDocumentParameters, IReadOnlyList<long> relatedItemIds);

        /// <summary>
        /// Same as the overload above but with no related items to link.
        /// </summary>
        Task<ItemUniqueId> CreateDocumentAsync(CreateDocumentParameters createDocumentParameters);

        /// <summary>
        /// Creates a document asynchronously from template.
        /// </summary>
        /// <param name="createDocumentParameters"><see cref="CreateDocumentParameters"/></param>
        /// <param name="relatedItemIds">Ids of related items.</param>
        /// <returns><see cref="Task{Nortavex.ObjectModel.ItemUniqueId}"/></returns>
        Task<ItemUniqueId> CreateDocumentFromTemplateAsync(CreateDocumentParameters createDocumentParameters, IReadOnlyList<long> relatedItemIds);

        /// <summary>
        /// Copies the existing document.
        /// </summary>
        /// <exception cref="ArgumentException"><paramref name="sourceDocument"/> has the wrong type.</exception>
        ItemUniqueId CopyDocument(BusinessItem sourceDocument);

        /// <summary>
        /// Asynchronously copies the source document and attach it to the item
        /// </summary>
        /// <returns><see cref="Task{String}"/></returns>
        Task<string> GetDocumentCopyPathAsync(long documentId);

        /// <summary>
        /// Creates attachments from source files (documents) with the <see cref="DocumentService.CopyDocumentFile"/> method.
        /// </summary>
        /// <param name="item">The document.</param>
        /// <param name="sourceDocuments">The source documents.</param>
        void CreateAttachments(BusinessItem item, IEnumerable<ItemUniqueId> sourceDocuments);

        /// <summary>
        /// Creates the attachments. For each source file creates attachment.
        /// </summary>
        void CreateAttachments(BusinessItem item, IEnumerable<string> sourceFileNames);

        /// <summary>
        /// Copies the source documents. See <see cref="DocumentService.CopyDocument"/>
        /// </summary>
        void CopyDocuments(BusinessItem item, IEnumerable<ItemUniqueId> sourceDocuments);

        /// <summary>
        /// Checks if any attachments were added with ignored extension.
        /// If so asks if new attachments should be deleted.
        /// </summary>
        /// <param name="portal"></param>
        /// <param name="traceSource"></param>
        /// <returns>
        /// True - validated successfuly, false - user cancelled validation.
        /// </returns>
        bool ValidateAttachments(Portal portal, System.Diagnostics.TraceSource traceSource);

        /// <summary>
        /// Security settings given to a newly created document unless the caller sets its own.
        /// </summary>
        DocumentSecuritySettings GetNewDocumentDefaultSecuritySettings();

        /// <summary>
        /// Saves an attachment as a document
        /// </summary>
        /// <param name="createDocumentParameters"><see cref="CreateDocumentParameters"/></param>
        /// <param name="attachmentUniqueId">Id of an attachment to be converted as a document.</param>
        /// <returns>An id of the created document.</returns>
        Task<ItemUniqueId> SaveAttachmentAsDocumentAsync(CreateDocumentParameters createDocumentParameters, ItemUniqueId attachmentUniqueId);
    }
}
