/*
 * Renders a report for a business item to a PDF file and attaches that file to an email through
 * the document service. Each instance gets its own folder under the portal temp path when it is
 * constructed. AttachReports writes files into that folder, and Dispose deletes the folder with
 * everything in it. Dispose the instance only after all attachments for it have been created.
 * Subclasses choose the report through GetReportId and may supply a file name template.
 */
using System;
using System.IO;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BusinessSuite.Reports;
using static OblaTec.BusinessSuite.Reports.ReportEngine;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.CRM.Documents;
using Nortavex.Utils;

namespace Nortavex.Business.Common.ItemEmails
{
    public abstract class DocumentEmailAttachmentCreator<T> : IDisposable where T : BusinessItem
    {
        /// <summary>
        /// Compared case-insensitively in GetAttachmentFileName, so a name already ending in ".PDF"
        /// gets no second extension.
        /// </summary>
        protected const string PdfFileType = ".pdf";

        protected readonly Portal portal;
        protected readonly IDocumentService documentService;
        protected readonly IBusinessItemTextService businessItemTextService;
        protected readonly ReportSaveType reportSaveType;
        protected readonly string tempReportDirectory;

        public DocumentEmailAttachmentCreator(Portal portal, 
            IDocumentService documentService, IBusinessItemTextService businessItemTextService, ReportSaveType reportSaveType)
        {
            this.portal = portal;
            this.documentService = documentService;
            this.businessItemTextService = businessItemTextService;
            this.reportSaveType = reportSaveType;

            // The folder is named by a new GUID, so separate instances never share a folder. Two
            // items that yield the same file name within one instance write to the same path.
            tempReportDirectory = Path.Combine(this.portal.TempPath, Guid.NewGuid().ToString());
            Directory.CreateDirectory(tempReportDirectory);
        }

        /// <summary>
        /// Saves signed PDFs when digital signing of documents is on in the registry, plain PDFs
        /// otherwise.
        /// </summary>
        public DocumentEmailAttachmentCreator(Portal portal, IDocumentService documentService, IBusinessItemTextService businessItemTextService)
            : this(portal, documentService, businessItemTextService,
                Constants.DocumentManagement.Registry.EnableDigitalSignatureForDocuments.Value ? ReportSaveType.SignedPDF : ReportSaveType.PDF)
        {
        }

        /// <summary>
        /// Get the id of the report combined with the given item.
        /// </summary>
        /// <param name="item">The item for which to get the report.</param>
        /// <returns>The report id.</returns>
        protected abstract long GetReportId(T item);

        /// <summary>
        /// Null or empty means the name is built from the item's cached texts. A template
        /// containing "[{" is passed through item.ReplaceSQL. Any other template is used as it
        /// stands, after trimming.
        /// </summary>
        protected virtual string? FileNameTemplateString => null;

        public virtual void AttachReports(DBScript dbs, T item, Email email)
        {
            var reportId = GetReportId(item);

            var tempFileNameWithDirectory = Path.Combine(tempReportDirectory, GetAttachmentFileName(item));

            // The save happens inside the using block, so the engine is disposed before the file
            // path is handed to CreateAttachment.
            using (var reportEngine = new ReportEngine(item, reportId, false, true))
            {
                reportEngine.SaveReportAs(tempFileNameWithDirectory, reportSaveType);
            }

            // The attachment is linked to the email by its UniqueId and to the file by its full
            // path. The file stays in the temp folder until Dispose.
            documentService.CreateAttachment(dbs, new CreateAttachmentParameters(email.UniqueId, tempFileNameWithDirectory));
        }

        protected virtual string GetAttachmentFileName(T item)
        {
            string fileName;

            if (!string.IsNullOrEmpty(FileNameTemplateString))
            {
                var templateString = FileNameTemplateString.Trim();
                fileName = !string.IsNullOrEmpty(templateString) && templateString.IndexOf("[{", StringComparison.InvariantCultureIgnoreCase) > -1 
                    ? item.ReplaceSQL(templateString) 
                    : templateString;
            }
            else
            {
                // Without a template, the name is the medium item text and the long item text
                // joined by a space. For example, "Quote" and "Q-100 Main Street" give "Quote
                // Q-100 Main Street".
                fileName = portal.Cache.GetItemTextMedium(item.UniqueId.Boid) + " " + businessItemTextService.GetText(item.ID, ItemCacheFormat.Long);
            }

            // Truncation to 80 characters happens before the extension is added, so a final name
            // can reach 84 characters. ValidateFileName is given '_' as the character argument.
            fileName = fileName.TruncateTo(80).ValidateFileName('_');

            if (!fileName.EndsWith(PdfFileType, StringComparison.InvariantCultureIgnoreCase))
            {
                fileName += PdfFileType;
            }

            return fileName;
        }

        public void Dispose()
        {
            // The existence check lets Dispose run more than once. A delete that throws leaves the
            // folder in place instead of failing the caller.
            if (!string.IsNullOrEmpty(tempReportDirectory) && Directory.Exists(tempReportDirectory))
            {
                try
                {
                    Directory.Delete(tempReportDirectory, true);
                }
                catch
                {
                    // ignored
                }
            }
        }
    }
}
