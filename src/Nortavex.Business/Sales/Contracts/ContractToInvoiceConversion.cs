/*
 * Converts a contract version into an invoice. CreateTargetDocument first checks status, due date
 * and tax codes, then hands off to the base conversion. The handlers added in AddDefaultHandlers
 * do the contract-specific work. After the document is created, that handler builds the
 * placeholder service for the next period and passes the contract data to
 * ContractToInvoiceConversionHandler. After the items are copied, the other handler advances the
 * source's invoicing period in the same DBScript. The replacementService field is shared state:
 * the after-create handler sets it, and the per-line and per-table hooks read it.
 */
using System;
using System.Collections.Generic;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.Sales.Documents;
using OblaTec.BusinessSuite.SalesPurchaseBase.Documents;
using OblaTec.BW2Browser.Database;
using static OblaTec.BW2Browser.Portal;
using static Nortavex.Business.Constants;
using static Nortavex.Business.Constants.Sales.Dimensions;
using DocumentBase = OblaTec.BusinessSuite.SalesPurchaseBase.Documents.DocumentBase;

namespace Nortavex.Business.Sales.Contracts
{
    /// <summary>
    /// Turns a released contract version into an invoice and moves the contract on to its next
    /// invoicing period.
    /// </summary>
    public class ContractToInvoiceConversion : SalesDocumentConversion
    {
        /// <summary>
        /// Null until AfterDocumentCopy_ContractToInvoice runs; OnItemCreated and
        /// OnBeforeDocumentItemExport use it without a null check.
        /// </summary>
        protected ReplaceAbonnementPlaceholderService replacementService;

        /// <summary>
        /// Fixes the conversion to run from the contract object to the invoice object; only the
        /// portal is passed in.
        /// </summary>
        public ContractToInvoiceConversion(Portal portal)
            : base(
                portal.Application,
                portal,
                Constants.Sales.Objects.Contract.Guid,
                Constants.Sales.Objects.Invoice.Guid)
        {
        }

        /// <summary>
        /// Runs three checks in order (status, due date, tax codes), and any failing check throws
        /// before a target document exists.
        /// </summary>
        protected override DocumentBase CreateTargetDocument(DocumentBase sbi, string targetDocumentBOGuid)
        {
            //  Controle Statusvelden overnomen uit Versie
            if (sbi.Properties["SalesDocument_Edit_Status_Dimension_ID"].ValueAsInt64 != EditStatusReleased.Id
                || sbi.Properties["SalesDocument_Status_Dimension_ID"].ValueAsInt64 != DocumentStatusInProcess.Id)
            {
                // Both conditions must hold, edit status Released and document status In Process;
                // a released version in any other document status is rejected.
                throw ContractInvoicingException.CreateNotReleased();
            }

            // With the registry switch on, a due date after today blocks invoicing; a due date of
            // today is allowed.
            if (Constants.Sales.Registry.GenerateContractInvoiceOnlyIfDue.Value
                && sbi.Properties["SalesDocument_DateDue"].ValueAsDateTime > DateTime.Today)
            {
                throw ContractInvoicingException.CreateNotDue();
            }

            //  Check if there are inactive taxcodes
            string query =
$@"SELECT COUNT(*)
FROM terpSalesDocumentsItems
JOIN terpTaxcodes ON SalesDocumentItem_Taxcode_ID = Taxcode_ID
WHERE SalesDocumentItem_SalesDocument_ID = {sbi.ID}
AND Taxcode_Active <> 1";

            // Any line with a tax code that is not active stops the whole invoice before a target
            // document is made.
            if (Convert.ToInt32(this.portal.GetSQLValue(query)) > 0)
            {
                throw ContractInvoicingException.CreateInactiveTaxCodes();
            }

            // Reached only when all three checks pass.
            return base.CreateTargetDocument(sbi, targetDocumentBOGuid);
        }

        protected override void AddDefaultHandlers()
        {
            base.AddDefaultHandlers();

            // These two handlers drive the contract-specific steps around the base copy.
            this.AfterCreateDocumentDelegate += AfterDocumentCopy_ContractToInvoice;
            this.AfterCopyItemsDelegate += AfterCopyItems_ContractToInvoice;
        }

        protected override void RemoveDefaultHandlers()
        {
            // Removed in the reverse order of adding, own handlers before the base ones.
            this.AfterCopyItemsDelegate -= AfterCopyItems_ContractToInvoice;
            this.AfterCreateDocumentDelegate -= AfterDocumentCopy_ContractToInvoice;

            base.RemoveDefaultHandlers();
        }

        private void AfterDocumentCopy_ContractToInvoice(DocumentBase tbi, DocumentBase sbi)
        {
            // A direct cast, so a source that does not implement IContractToInvoiceSourceDocument
            // throws InvalidCastException here.
            IContractToInvoiceSourceDocument source = (IContractToInvoiceSourceDocument) sbi;

            // The invoice covers the source's next period, taken from a fresh InvoicingPeriod
            // read.
            var period = new DateTimeInterval(
                source.InvoicingPeriod.NextPeriodStartDate,
                source.InvoicingPeriod.NextPeriodEndDate);

            // The replacement service is created here and used by later steps in OnItemCreated and
            // OnBeforeDocumentItemExport, so document creation has to run before them.
            this.replacementService = new ReplaceAbonnementPlaceholderService(
                period.Start,
                period.End,
                tbi.Portal.Cache.GetItemTextMedium(source.InvoicingPeriod.PeriodId),
                tbi.GetLanguageCulture()
            );

            new ContractToInvoiceConversionHandler
            {
                // Counts this invoice in; a source with 3 actual invoices gives the new invoice
                // the number 4.
                SourceDocumentId = sbi.ID,
                ActualInvoices = sbi.Properties["SalesDocument_Abo_ActualInvoices"].ValueAsInt32 + 1,
                InvoiceDate = sbi.Properties["SalesDocument_DateDue"].ValueAsDateTime,
                Period = period,
                AddressDocumentTo = sbi.Properties["SalesDocument_AddressDocumentTo"].ValueAsString,
                AddressDocumentCopyTo = sbi.Properties["SalesDocument_AddressDocumentCopyTo"].ValueAsString,
                ReplacePlaceholderService = this.replacementService
            }.UpdateInvoice(tbi);
        }

        /// <summary>
        /// Advances the contract's period through the same DBScript as the copied lines, so the
        /// change is written when that script executes.
        /// </summary>
        private void AfterCopyItems_ContractToInvoice(BusinessItem tbi, BusinessItem sbi, List<long> lineRestrictions, Dictionary<long, decimal> quantityCorrections, DBScript dbs)
        {
            ((IContractToInvoiceSourceDocument) sbi).SetNextInvoicingPeriod(dbs);
        }

        protected override void OnItemCreated(
            DocumentBase tbi, DocumentBase sbi, BusinessItem sourceLine, BusinessItem targetLine)
        {
            // Visits every property of the new target line.
            foreach (var businessProperty in targetLine.Properties.GetProperties())
            {
                // Only memo fields get their period placeholders replaced; other text types keep
                // their values.
                if (businessProperty.DataType ==
                    BusinessProperty.BusinessPropertyDataTypeEnum.tString)
                {
                    businessProperty.ManagedValue = this.replacementService.ReplaceAboPeriodPlaceholders(businessProperty.ValueAsString);
                }
            }

            base.OnItemCreated(tbi, sbi, sourceLine, targetLine);
        }

        protected override void OnBeforeDocumentItemExport(Table t, ItemTranslatorInfo iti)
        {
            base.OnBeforeDocumentItemExport(t, iti);

            // Runs after the base export, so placeholders are replaced in the table that the base
            // produced.
            this.replacementService.ReplaceAboPeriod(t);
        }
    }
}
