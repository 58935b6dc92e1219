/*
 * Renders a sales document's default report into the temp report directory and links that file
 * twice through documentService.CreateAttachment: once to the email and once to the document, with
 * the sales document report role and version. If the document has a payment part report that the
 * default report's binder does not already append, that report is rendered to a second file and
 * linked the same two ways. All links go onto the caller's DBScript. The payment part step runs
 * inside the default engine's using block because it reads that engine's report binder.
 */
namespace Nortavex.Business.Sales.ItemEmails
{
    using Nortavex.Business.CRM.Activity;
    using Nortavex.Business.CRM.Documents;
    using OblaTec.BusinessSuite.Sales.Documents;
    using OblaTec.BusinessSuite.Reports;
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Database;
    using System;
    using System.IO;
    using System.Linq;
    using Nortavex.Business;

    public class PaymentPartSalesDocumentEmailAttachmentCreator : SalesDocumentEmailAttachmentCreator
    {
        public PaymentPartSalesDocumentEmailAttachmentCreator(Portal portal, IDocumentService documentService, IBusinessItemTextService businessItemTextService) : base(portal, documentService, businessItemTextService)
        {
        }

        public override void AttachReports(DBScript dbs, DocumentBase item, Email email)
        {
            long defaultReportID = item.GetDefaultReportID();
            // A value of 0 means the document has no payment part report, and the second report is
            // skipped.
            long paymentPartReportId = item.GetPaymentPartReportId();
            string filePath = Path.Combine(tempReportDirectory, GetAttachmentFileName(item));
            using (ReportEngine engine = new ReportEngine(item, defaultReportID, false, true))
            {
                // The file has to exist before either CreateAttachment call, because both are
                // given only its path.
                engine.SaveReportAs(filePath, reportSaveType);
                documentService.CreateAttachment(dbs, new CreateAttachmentParameters(email.UniqueId, filePath));
                CreateAttachmentParameters parameters = new CreateAttachmentParameters(item.UniqueId, filePath)
                {
                    DocumentRoleId = Constants.DocumentManagement.Dimensions.DocumentLinkRoleSalesDocumentReport.Id,
                    Version = reportAttachmentVersion
                };
                documentService.CreateAttachment(dbs, parameters);
                if (paymentPartReportId != 0L)
                {
                    // The slip is attached separately only when the binder's appended report list
                    // exists and does not contain the payment slip report; when that list is null the
                    // comparison is null, not false, so no slip is added.
                    if (engine.ActiveReportReportBinder.AppendReportIds?.Contains(paymentPartReportId) == false)
                    {
                        // Replace acts on every occurrence of PdfFileType in the whole path,
                        // directory included. The slip file therefore lands in the same directory,
                        // under the report's name with QR.pdf in place of the extension.
                        string paymentPartFilePath = filePath.Replace(PdfFileType, "QR.pdf");
                        // A separate engine renders the slip and is disposed before the slip is
                        // linked, while the outer engine stays open until the method ends.
                        using (ReportEngine paymentPartEngine = new ReportEngine(item, paymentPartReportId, false, true))
                        {
                            paymentPartEngine.SaveReportAs(paymentPartFilePath, reportSaveType);
                        }
                        documentService.CreateAttachment(dbs, new CreateAttachmentParameters(email.UniqueId, paymentPartFilePath));
                        CreateAttachmentParameters paymentPartParameters = new CreateAttachmentParameters(item.UniqueId, paymentPartFilePath)
                        {
                            DocumentRoleId = Constants.DocumentManagement.Dimensions.DocumentLinkRoleSalesDocumentReport.Id,
                            Version = this.reportAttachmentVersion
                        };
                        documentService.CreateAttachment(dbs, paymentPartParameters);
                    }
                }
            }
        }
    }
}
