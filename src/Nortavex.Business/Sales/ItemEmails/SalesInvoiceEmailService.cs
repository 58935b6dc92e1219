/*
 * Sends invoice emails with invoice-specific templates and extra template values, and builds PDF
 * attachments with embedded ZUGFeRD XML. For web-link emails it creates the reports and links them
 * to the invoice instead of to the email. The attachment creator renders the default report to a
 * temp file, embeds the XML and, when enabled, signs it. It then attaches the file to the email if
 * there is one and to the document, and adds a separate payment-part PDF when the main report does
 * not already append it.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BusinessSuite.Reports;
using OblaTec.BusinessSuite.Sales.Documents;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.CRM.Documents;
using Nortavex.Business.Common;
using Nortavex.Business.Common.HtmlTemplates;
using Nortavex.Business.Common.ItemEmails;
using static Nortavex.Business.Constants;
using Nortavex.Connectivity.eBilling.Interfaces;
using Nortavex.DigitalSignature;
using Nortavex.Diagnostics.Extensions;
using Nortavex.DocumentServer;
using Nortavex.ObjectModel;
using Nortavex.Utils;

namespace Nortavex.Business.Sales.ItemEmails
{
    /// <summary>
    /// Custom sales invoice email service. The default implementation provided here can either send download links (<see cref="BusinessItemEmailType.WebLink"/>)
    /// or create a report and attach it to the email.
    /// </summary>
    public class SalesInvoiceEmailService : SalesDocumentEmailService
    {
        public SalesInvoiceEmailService(Portal portal, IDocumentService documentService, IEmailAddressService emailAddressService, IBusinessItemTextService businessItemTextService, ISalutationService salutationService)
            : base(portal, documentService, emailAddressService, businessItemTextService, salutationService)
        {
            // Reduce order for implementation to allow for custom email services with higher order.
            Order = 10;
        }

        /// <inheritdoc/>
        public override bool IsApplicable(ItemUniqueId itemUniqueId)
        {
            // Applies only to items whose object ID is the invoice object.
            return itemUniqueId.Boid == Constants.Sales.Objects.Invoice.Id;
        }

        /// <inheritdoc/>
        protected override SalesDocumentEmailAttachmentCreator CreateAttachmentCreator()
        {
            // A new creator is made on each call; callers own it and dispose it, as the using
            // block below does.
            return new ZugferdSalesDocumentEmailAttachmentCreator(portal, documentService, businessItemTextService);
        }

        /// <inheritdoc/>
        protected override string GetRequestTemplateName(BusinessItemEmailType messageType)
        {
            // Any type other than WebLink uses the attachment template.
            switch (messageType)
            {
                case BusinessItemEmailType.WebLink:
                    return "InvoiceWebLink";
                default:
                    return "InvoiceAttachment";
            }
        }

        /// <summary>
        /// For web links the reports are built in their own transactional script with a null email,
        /// so they are linked only to the invoice and the email is returned unchanged.
        /// </summary>
        protected override Email AttachReports(DocumentBase item, Email email, BusinessItemEmailType emailType)
        {
            //Create the ZUGFERD PDF documents AND link them with the document.
            if (emailType == BusinessItemEmailType.WebLink)
            {
                using (var dbs = portal.CreateTransactionalDBScript())
                {
                    using (var attachmentCreator = CreateAttachmentCreator())
                    {
                        attachmentCreator.AttachReports(dbs, item, null);
                    }

                    dbs.Execute();
                }

                //Do NOT add the normal attachment anymore!
                return email;
            }

            return base.AttachReports(item, email, emailType);
        }

        /// <inheritdoc/>
        protected override Nortavex.Business.Common.HtmlTemplates.Replacements GetReplacements(
            DocumentBase item,
            ItemUniqueId recipientUniqueId,
            int languageNumber,
            CultureInfo cultureInfo)
        {
            // The due date and both links are added only when a server base address is set; for
            // invoice ID 42 the link path is invoices/42/invoice under that address.
            var replacements = base.GetReplacements(item, recipientUniqueId, languageNumber, cultureInfo);

            string baseUrl = Constants.VNextIntegration.Registry.ServerBaseAddress.Value;

            if (!string.IsNullOrEmpty(baseUrl))
            {
                replacements.AddDate("DueDate", item.Properties["SalesDocument_DateDue"].ValueAsDateTime);
                replacements.AddRaw("Url", UrlHelper.Combine(baseUrl, $"invoices/{item.UniqueId.Id}/invoice"));
                replacements.AddRaw("DebtorDocumentsUrl", UrlHelper.Combine(baseUrl, "invoices"));
            }

            return replacements;
        }
    }

    /// <summary>
    /// Invoice email attachments contain additional information in the PDF.
    /// </summary>
    public class ZugferdSalesDocumentEmailAttachmentCreator : SalesDocumentEmailAttachmentCreator
    {
        /// <summary>The trace.</summary>
        private static readonly TraceSource trace = new TraceSource("Business.DocumentManagement");

        /// <summary>
        /// Initializes a new instance of the <see cref="ZugferdSalesDocumentEmailAttachmentCreator"/> class.
        /// </summary>
        public ZugferdSalesDocumentEmailAttachmentCreator(Portal portal, IDocumentService documentService, IBusinessItemTextService businessItemTextService)
            : base(portal, documentService, businessItemTextService)
        {
        }

        public override void AttachReports(DBScript dbs, DocumentBase item, Email email)
        {
            // ID of the default report and ID of the payment-part report, where 0 means no payment
            // part.
            var defaultReport = item.GetDefaultReportID();
            var paymentReport = item.GetPaymentPartReportId();

            // Every file this method writes starts from this path in the temp report directory.
            var tempFileName = Path.Combine(tempReportDirectory,
                GetAttachmentFileName(item));

            var time = Stopwatch.StartNew();
            using (var reportEngine = new ReportEngine(item, defaultReport, false, true))
            {
                // save main attachment
                reportEngine.SaveReportAs(tempFileName, reportSaveType);

                // The XML is embedded right after saving and before any attachment is made, so
                // both attachments get the enriched file.
                AddZugferdXml(item, tempFileName);

                // Email is null on the web-link path, which leaves only the document attachments.
                if (email != null)
                {
                    documentService.CreateAttachment(dbs,
                        new CreateAttachmentParameters(email.UniqueId, tempFileName));
                }

                // The main report is linked to the invoice through a source-document wrapper, with
                // the report role and the report attachment version.
                var mainAttachment = new CreateAttachmentParameters(new OblaTec.BusinessSuite.SalesPurchaseBase.Documents.SalesDocumentSourceDocumentItem(item), tempFileName)
                    { DocumentRoleId = Constants.DocumentManagement.Dimensions.DocumentLinkRoleSalesDocumentReport.Id, Version = reportAttachmentVersion };
                documentService.CreateAttachment(dbs, mainAttachment);

                // A separate payment file is made only when a payment report exists and the main
                // report's append list is present and lacks it; a null list makes the comparison
                // false, so no extra file is made.
                if (paymentReport != 0
                    && reportEngine.ActiveReportReportBinder.AppendReportIds?.Contains(paymentReport) == false)
                {
                    // Save swiss qr reference attachment
                    var qrReferenceTempFileName = tempFileName.Replace(PdfFileType, "QR.pdf");
                    // The payment file's name comes from replacing the PDF file type in the main
                    // name with QR.pdf.
                    using (var reportEngine2 = new ReportEngine(item, paymentReport, false, true))
                    {
                        reportEngine2.SaveReportAs(qrReferenceTempFileName, reportSaveType);
                    }

                    if (email != null)
                    {
                        documentService.CreateAttachment(dbs,
                            new CreateAttachmentParameters(email.UniqueId, qrReferenceTempFileName));
                    }

                    // Unlike the main report, this attachment is linked straight to the invoice's
                    // unique ID.
                    var qrAttachment = new CreateAttachmentParameters(item.UniqueId, qrReferenceTempFileName)
                        { DocumentRoleId = Constants.DocumentManagement.Dimensions.DocumentLinkRoleSalesDocumentReport.Id, Version = reportAttachmentVersion };
                    documentService.CreateAttachment(dbs, qrAttachment);
                }
            }
            // The elapsed time covers rendering, XML embedding, signing and attachment creation.
            time.Stop();
            trace.Information0($"Created report for [{item.SalesDocumentNumber}] in [{time.ElapsedMilliseconds}] ms");
        }

        private void AddZugferdXml(DocumentBase item, string reportFileName)
        {
            var zugFerdXmlGenerator = ContainerFactory.GetItem<IZugFerdXmlGenerator>();

            var time = Stopwatch.StartNew();
            // The identifier is ZF, the item ID, then a random Guid's hash code, which may be
            // negative and so add a minus sign; it serves as the XML ID and as the signed file
            // name.
            var uniqueId = $"ZF{item.ID}{Convert.ToString(Guid.NewGuid().GetHashCode())}";
            var invoicxeXmlBytes = zugFerdXmlGenerator.GetInvoiceXML(item.ID, uniqueId);
            // The XML bytes are decoded as UTF-8 and embedded into the PDF, which then overwrites
            // the report file in place.
            var digitalSalesInvoiceBytes =
                ZugFerdUtils.AttachXmlToPdfA(File.ReadAllBytes(reportFileName), System.Text.Encoding.UTF8.GetString(invoicxeXmlBytes));
            File.WriteAllBytes(reportFileName, digitalSalesInvoiceBytes);
            trace.Information0($"Added ZUGFERD Xml to [{item.SalesDocumentNumber}] in [{time.ElapsedMilliseconds}] ms");

            // ZUGFERD digital signature management
            DigitallySignDocument(reportFileName, uniqueId);
        }

        private void DigitallySignDocument(string reportFileName, string identifier)
        {
            // Signing runs only when the registry switch is on; otherwise the file keeps just the
            // embedded XML.
            if (Constants.DocumentManagement.Registry.EnableDigitalSignatureForZugFerdDocuments.Value)
            {
                var digitalSignedTempFileName = Path.Combine(tempReportDirectory, $"{identifier}{PdfFileType}");

                // The signing service is fetched for the current portal user.
                var digitalSigningService =
                    ContainerFactory.GetItem<IDigitalSigningServiceFactory>().GetDigitalSigningService(portal.User.UniqueId);
                digitalSigningService.SignPDF(reportFileName, digitalSignedTempFileName);

                // The signed copy goes to its own temp file and then overwrites the report, so
                // callers keep using the same path.
                File.Copy(digitalSignedTempFileName, reportFileName, true);
            }
        }
    }    
}
