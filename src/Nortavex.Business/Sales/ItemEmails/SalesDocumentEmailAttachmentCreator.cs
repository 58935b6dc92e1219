/*
 * Renders a sales document's default report into the temp report directory and links the file both
 * to the email and to the document itself, using the caller's DBScript. The document link carries
 * the sales document report role and a version stamp taken when the creator is built. The save
 * format, signed or plain PDF, is chosen once in the constructor from a registry flag. The file
 * name comes from a registry template when one is set, and otherwise from the document's long text
 * plus its account's medium text.
 */
namespace Nortavex.Business.Sales.ItemEmails
{
    using Nortavex.Business.CRM.Activity;
    using Nortavex.Business.CRM.Documents;
    using Nortavex.Business.Common.ItemEmails;
    using OblaTec.BusinessSuite.Sales.Documents;
    using OblaTec.BusinessSuite.Reports;
    using OblaTec.BusinessSuite.SalesPurchaseBase.Documents;
    using DocumentBase = OblaTec.BusinessSuite.Sales.Documents.DocumentBase;
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Database;
    using Nortavex.Diagnostics.Extensions;
    using System;
    using System.Diagnostics;
    using System.IO;
    using Nortavex.Utils;
    using Nortavex.Business;

    public class SalesDocumentEmailAttachmentCreator : DocumentEmailAttachmentCreator<DocumentBase>
    {
        private static readonly TraceSource trace = new TraceSource("Business.DocumentManagement");
        /// <summary>
        /// Set once per instance, so every file linked by the same creator gets the same version.
        /// </summary>
        protected readonly string reportAttachmentVersion;

        public SalesDocumentEmailAttachmentCreator(Portal portal, IDocumentService documentService, IBusinessItemTextService businessItemTextService) : base(portal, documentService, businessItemTextService, Constants.DocumentManagement.Registry.EnableDigitalSignatureForDocuments.Value ? ReportEngine.ReportSaveType.SignedPDF : ReportEngine.ReportSaveType.PDF)
        {
            // The version is the date plus seconds since midnight rounded to whole seconds:
            // 14:30:05.6 gives the date followed by .52206.
            this.reportAttachmentVersion = $"{DateTime.Now:yyyy.MM.dd}.{DateTime.Now.TimeOfDay.TotalSeconds:f0}";
        }

        protected override string FileNameTemplateString => Constants.Sales.Registry.SalesDocumentAttachmentNameTemplateString.Value;

        public override void AttachReports(DBScript dbs, DocumentBase item, Email email)
        {
            long defaultReportID = item.GetDefaultReportID();
            string filePath = Path.Combine(tempReportDirectory, GetAttachmentFileName(item));
            // The timing covers rendering and both CreateAttachment calls, and is logged with the
            // document number.
            var timer = Stopwatch.StartNew();
            using (ReportEngine engine = new ReportEngine(item, defaultReportID, false, true))
            {
                engine.SaveReportAs(filePath, reportSaveType);
            }
            documentService.CreateAttachment(dbs, new CreateAttachmentParameters(email.UniqueId, filePath));
            CreateAttachmentParameters parameters = new CreateAttachmentParameters(item.UniqueId, filePath)
            {
                DocumentRoleId = Constants.DocumentManagement.Dimensions.DocumentLinkRoleSalesDocumentReport.Id,
                Version = this.reportAttachmentVersion
            };
            documentService.CreateAttachment(dbs, parameters);
            timer.Stop();
            trace.Information0($"Created report for [{item.SalesDocumentNumber}] in [{timer.ElapsedMilliseconds}] ms");
        }

        protected override long GetReportId(DocumentBase item)
        {
            long defaultReportID = item.GetDefaultReportID();
            return defaultReportID;
        }

        protected override string GetAttachmentFileName(DocumentBase item)
        {
            if (string.IsNullOrEmpty(this.FileNameTemplateString))
            {
                var documentTypeDescription = businessItemTextService.GetText(item.UniqueId.Id, ItemCacheFormat.Long);
                // AccountId 0 means only the document text is used. An account whose medium text
                // trims to empty adds nothing either.
                if (item.AccountId != 0L)
                {
                    string itemTextMedium = this.portal.Cache.GetItemTextMedium(item.AccountId).Trim();
                    if (!string.IsNullOrEmpty(itemTextMedium))
                    {
                        documentTypeDescription = $"{documentTypeDescription} {itemTextMedium}";
                    }
                }
                // The extension is appended after TruncateTo and ValidateFileName have run, so
                // neither acts on it. It is appended only when the name does not already end with
                // it, in any letter case.
                documentTypeDescription = documentTypeDescription.TruncateTo(80).ValidateFileName();
                if(!documentTypeDescription.EndsWith(PdfFileType, StringComparison.InvariantCultureIgnoreCase))
                {
                    documentTypeDescription += PdfFileType;
                }
                return documentTypeDescription;
            }

            return base.GetAttachmentFileName(item);
        }
    }
}
