/*
 * Removes email attachments that have no binary data. Two queries find the linked attachments with
 * zero data length and the email's embedded-picture document, if it also lacks data. ProcessEmail
 * then queues their deletion, appends their names to the email's keywords, adds an action history
 * entry and saves the email. All of this goes into one script executed as a single transaction.
 */
namespace Nortavex.Business.CRM.Email;

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;
using Nortavex.Utils;

public class EmailRemoveInvalidAttachmentService
{
    private static readonly TraceSource Trace = new TraceSource("Business.DocumentManagement");

    private readonly Portal portal;

    public EmailRemoveInvalidAttachmentService(Portal portal)
    {
        this.portal = portal;
    }

    /// <summary>
    /// Deletes the email attachments that have no binary data and records their names in the email keywords.
    /// </summary>
    public void ProcessEmail(long emailId)
    {
        // Both lookups run before the email is opened, so nothing is opened or written when there
        // is nothing to remove.
        var attachments = this.GetAttachmentsWithoutData(emailId);
        var embeddedPictureAttachment = this.GetEmbeddedPictureAttachmentWithoutData(emailId);
        // The email stays null until OpenItem succeeds; the finally block relies on that.
        if (!attachments.Any() && embeddedPictureAttachment is null) return;
        BusinessItem email = null;
        try
        {
            email = this.portal.OpenItem(emailId, BusinessItem.OpenStyle.OpenForWrite, null);
            var invalidPropertyMatched = email.Properties["Activity_Keywords"];
            var invalidPropTextValue = invalidPropertyMatched.ValueAsString ?? string.Empty;
            // The note is appended to the existing keywords. For example, "abc" becomes
            // "abcDeleted invalid attachments: a.pdf;b.png;".
            invalidPropTextValue += "Deleted invalid attachments: ";
            using var dbScript = this.portal.CreateDBScript();
            // Statements only accumulate here. Nothing reaches the database until Execute at the
            // end, inside one transaction.
            dbScript.AddBeginTransaction();
            dbScript.AddCommitAllTransactionsOnExecute();
            var deleteinfo = this.portal.CreateDeleteInfo(null);
            foreach (var invalidAttachment in attachments)
            {
                // Throwing before Execute aborts the whole run, so no attachment is deleted and
                // the email is not saved.
                if (invalidAttachment.DataLength > 0)
                {
                    throw new InvalidOperationException("Attachment should have zero DataLength");
                }

                // A non-zero recorded size is logged as critical, but the attachment is still
                // deleted.
                if (invalidAttachment.Size != 0)
                {
                    Trace.TraceEvent(TraceEventType.Critical, 1000, $"Attachment {invalidAttachment.Name} ({invalidAttachment.DocumentUniqueId.Id})" +
                        $" of email {emailId} has a non-zero size {invalidAttachment.Size} but no binary data");
                }

                Trace.Warning($"Deleting attachment {invalidAttachment.Name} ({invalidAttachment.DocumentUniqueId.Id}) of email {emailId} with no binary data....");

                invalidPropTextValue += invalidAttachment.Name + ";";
                deleteinfo.DeleteItem(invalidAttachment.DocumentUniqueId.Id, invalidAttachment.DocumentUniqueId.Boid);
            }

            if (embeddedPictureAttachment is not null)
            {
                // The embedded picture found by the query must be the document the open email
                // references; otherwise the run aborts before anything is written.
                if (email.Properties["Activity_EmbeddedPictures_Document_ID"].ValueAsInt64 != embeddedPictureAttachment.DocumentUniqueId.Id)
                {
                    throw new InvalidOperationException("Embedded picture attachment id differs from invalidEmbeddedPictureAttachment.DocumentUniqueId.Id");
                }
                if (embeddedPictureAttachment.DataLength > 0)
                {
                    throw new InvalidOperationException("Embedded picture attachment should have zero DataLength");
                }
                Trace.Warning($"Deleting embedded picture attachment {embeddedPictureAttachment.Name} ({embeddedPictureAttachment.DocumentUniqueId.Id}) of email {emailId} with no binary data....");
                invalidPropTextValue += embeddedPictureAttachment.Name + ";";
                deleteinfo.DeleteItem(embeddedPictureAttachment.DocumentUniqueId.Id, embeddedPictureAttachment.DocumentUniqueId.Boid);
                email.Properties["Activity_EmbeddedPictures_Document_ID"].Value = null; //dbScript can't handle deletion of the source object which has reference from the target one (FBBW_SQLite: BW_NetUndefinedSourceOfLink)
            }

            // Deletions are added to the script before the email save, so both commit or fail
            // together.
            this.portal.PerformDeleteInfo(deleteinfo, dbScript);
            email.AddActionHistoryEntry(emailId, "InvalidAttachmentsWarning", true);
            // The note is cut to the property's MaxLength so the saved value fits the field.
            invalidPropertyMatched.ManagedValue = invalidPropTextValue.TruncateTo(invalidPropertyMatched.MaxLength, true);
            email.SaveAndCloseToDBScript(dbScript, false);
            dbScript.Execute();
        }
        finally
        {
            // Closes the email if it is still open, for example when an exception was thrown
            // before the save-and-close step.
            if (!BusinessItem.IsNullOrClosed(email))
            {
                email.Close();
            }
        }
    }

    /// <summary>
    /// Lists non-archived attachment documents linked to the email. The LEFT JOIN keeps documents
    /// that have no data row, and only rows with a DataLength of 0 are returned.
    /// </summary>
    public IEnumerable<AttachmentData> GetAttachmentsWithoutData(long emailId)
    {
        var sql = $@"SELECT Document_ID, Document_BOID, Document_Size, Document_Name, Document_Type
, DocumentData_Document_Guid, DATALENGTH(DocumentData_Data) AS DataLength
FROM terpDocumentsLinks
JOIN terpDocuments ON Document_ID = DocumentLink_Document_ID
LEFT JOIN terpDocumentsData ON Document_Guid = DocumentData_Document_Guid
WHERE DocumentLink_Item_ID = {emailId}
AND Document_IsArchived = 0
AND Document_IsAttachment = 1";
        var table = this.portal.GetTableNoCacheUpdate(sql);
        var res = new List<AttachmentData>();
        for (int i = 0; i < table.RowCount; i++)
        {
            var attachmentData = ParseAttachmentData(table, i);
            if (attachmentData.DataLength == 0)
            {
                res.Add(attachmentData);
            }
        }
        return res;
    }


    /// <summary>
    /// Reads the document referenced by the activity's embedded-pictures field. It returns null
    /// when there is no such attachment row or when that row has data.
    /// </summary>
    public AttachmentData GetEmbeddedPictureAttachmentWithoutData(long emailId)
    {
        var sql = $@"SELECT Document_ID, Document_BOID, Document_Size, Document_Name, Document_Type
, DocumentData_Document_Guid, DATALENGTH(DocumentData_Data) AS DataLength
FROM terpDocuments
JOIN terpActivities ON Document_ID = Activity_EmbeddedPictures_Document_ID
LEFT JOIN terpDocumentsData ON Document_Guid = DocumentData_Document_Guid
WHERE Activity_ID = {emailId}
AND Document_IsArchived = 0
AND Document_IsAttachment = 1";
        var table = portal.GetTableNoCacheUpdate(sql);
        if (table.RowCount == 0)
        {
            return null;
        }
        var attachmentData = ParseAttachmentData(table, 0);
        if (attachmentData.DataLength != 0)
        { 
            return null;
        }
        return attachmentData;
    }

    /// <summary>
    /// Name is Document_Name followed directly by Document_Type, with no separator added.
    /// </summary>
    private static AttachmentData ParseAttachmentData(OblaTec.BW2Browser.Tools.Table t, int i)
    {
        var res = new AttachmentData
        {
            DocumentUniqueId = new ItemUniqueId(t.GetValueAsInt64(i, "Document_ID"), t.GetValueAsInt64(i, "Document_BOID")),
            Size = t.GetValueAsInt64(i, "Document_Size"),
            Name = t.GetValueAsString(i, "Document_Name") + t.GetValueAsString(i, "Document_Type"),
            DataLength = t.GetValueAsInt64(i, "DataLength")
        };
        // Any row whose BOID is not the Document object throws. Because this runs inside the
        // lookups, the email is never opened in that case.
        if (res.DocumentUniqueId.Boid != Constants.DocumentManagement.Objects.Document.Id)
        {
            throw new InvalidOperationException($"Invalid attachment boid {res.DocumentUniqueId.Boid}");
        }
        return res;
    }

    /// <summary>
    /// One attachment row: document id and BOID, combined name, recorded size, and actual stored
    /// data length.
    /// </summary>
    public class AttachmentData
    {
        public ItemUniqueId DocumentUniqueId { get; set; }
        public string Name { get; set; }
        public long Size { get; set; }
        public long DataLength { get; set; }
    }
}
