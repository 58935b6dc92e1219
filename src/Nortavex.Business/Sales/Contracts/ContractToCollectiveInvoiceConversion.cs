/*
 * Merges contracts into one collective invoice, one source document at a time. For each source,
 * CopyDocumentItems first checks that it matches the target. It then queues a subtotal line with a
 * translated caption, lets the base class copy the lines, and finally copies the document discount
 * lines. The shared CollectiveConversionService sets parent subtotal links in the item-created and
 * export hooks and clears its mapping after import. When an invoicing account is given, the
 * account match check is relaxed and the target's account is set to that account after the
 * document is created.
 */
using System;
using System.Collections.Generic;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using static OblaTec.BW2Browser.Portal;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.Sales.Documents;
using OblaTec.BusinessSuite.SalesPurchaseBase.Documents;
using static Nortavex.Business.Constants;
using static Nortavex.Business.Constants.Sales.Objects;
using SalesPurchaseBase = OblaTec.BusinessSuite.SalesPurchaseBase;

namespace Nortavex.Business.Sales.Contracts
{
    public class ContractToCollectiveInvoiceConversion : ContractToInvoiceConversion
    {
        /// <summary>
        /// Built once in the constructor with this conversion, so every hook below works with the
        /// same service instance.
        /// </summary>
        protected CollectiveConversionService ConversionService;

        public long InvoicingAccountId { get; }

        /// <summary>
        /// Zero means no invoicing account override: the target keeps its own account, and each
        /// source must match it.
        /// </summary>
        public ContractToCollectiveInvoiceConversion(Portal portal)
            : this(portal, 0)
        {
        }

        public ContractToCollectiveInvoiceConversion(Portal portal, long invoicingAccountId)
            : base(portal)
        {
            this.InvoicingAccountId = invoicingAccountId;
            this.ConversionService = new CollectiveConversionService(this);
        }

        protected override string[] BinaryCopyItemBOGuids
        {
            get
            {
                return new string[]
                       {
                           SubtotalLine.Guid,
                           TextLine.Guid
                       };
            }
        }

        protected override string[] CopyItemBOGuids
        {
            get
            {
                return new string[]
                       {
                           ProductLine.Guid,
                           SubtotalDiscountLine.Guid
                       };
            }
        }

        /// <summary>
        /// Throws a cancellation with a localisable key when source sbi and target tbi differ in
        /// currency, contract period dimension or period start. Lines are therefore merged only
        /// into a target with the same currency and billing period.
        /// </summary>
        protected virtual void AssertSourceDocumentProperties(
            SalesPurchaseBase.Documents.DocumentBase sbi,
            SalesPurchaseBase.Documents.DocumentBase tbi)
        {
            if (tbi.Properties["SalesDocument_Currency_ID"].ValueAsInt64 !=
                sbi.Properties["SalesDocument_Currency_ID"].ValueAsInt64)
            {
                throw new BW2CancelledException("CollectiveInvoice.DifferentCurrencies");
            }
            if (tbi.Properties["SalesDocument_Abo_Period_Dimension_ID"].ValueAsInt64 !=
                sbi.Properties["SalesDocument_Abo_Period_Dimension_ID"].ValueAsInt64)
            {
                throw new BW2CancelledException("CollectiveInvoice.DifferentContractPeriods");
            }
            if (tbi.Properties["SalesDocument_Abo_DatePeriodStart"].ValueAsDateTime !=
                sbi.Properties["SalesDocument_Abo_DatePeriodStart"].ValueAsDateTime)
            {
                throw new BW2CancelledException("CollectiveInvoice.DifferentContractDatePeriodStart");
            }

            long targetAccountId = tbi.Properties["SalesDocument_Account_ID"].ValueAsInt64;
            // The accounts clash only if the target account equals neither the source's account
            // nor its invoice-to account, and no invoicing account was set. For example, target 10
            // with source 11 and invoice-to 10 passes; with invoice-to 12 it throws unless
            // InvoicingAccountId is non-zero.
            bool checkInvoicingAccount = targetAccountId
                != sbi.Properties["SalesDocument_Account_ID"].ValueAsInt64
                && targetAccountId != sbi.Properties["SalesDocument_AddressInvoiceTo_Account_ID"].ValueAsInt64
                && this.InvoicingAccountId == 0;

            if (checkInvoicingAccount)
            {
                throw new BW2CancelledException("CollectiveInvoice.DifferentAccounts");
            }
        }

        protected override void CopyDocumentItems(
            SalesPurchaseBase.Documents.DocumentBase sbi,
            SalesPurchaseBase.Documents.DocumentBase tbi,
            Dictionary<long, decimal> quantityCorrections,
            List<long> lineRestrictions,
            DBScript dbs)
        {
            // The check runs before anything is queued into dbs, so a mismatching source adds
            // nothing to the script.
            this.AssertSourceDocumentProperties(sbi, tbi);
            
            // The caption is translated into the source's language, with the language number
            // padded to two digits (1 becomes "01"). The subtotal line is queued before the base
            // copies the lines, so it already exists when copied lines get their parent subtotal.
            BusinessItem subtotalLine = this.ConversionService.CreateSubtotalLine(
                (OblaTec.BusinessSuite.Sales.Documents.DocumentBase)sbi,
                (OblaTec.BusinessSuite.Sales.Documents.DocumentBase)tbi,
                portal.Translation.GetFieldCaption("CollectiveInvoice.ContractSubtotalName", sbi.LanguageNumber.ToString("00")),
                dbs);
            subtotalLine.SaveAndCloseToDBScript(dbs, false);

            base.CopyDocumentItems(sbi, tbi, quantityCorrections, lineRestrictions, dbs);
            this.ConversionService.CopyDocumentDiscountLines((OblaTec.BusinessSuite.Sales.Documents.DocumentBase)sbi, (OblaTec.BusinessSuite.Sales.Documents.DocumentBase)tbi, dbs);
        }

        protected override void OnItemCreated(
            SalesPurchaseBase.Documents.DocumentBase tbi,
            SalesPurchaseBase.Documents.DocumentBase sbi, 
            BusinessItem sourceLine, 
            BusinessItem targetLine)
        {
            // Sets the copied line's parent subtotal before the base hook runs.
            this.ConversionService.SetParentSubtotalLine((OblaTec.BusinessSuite.Sales.Documents.DocumentBase)tbi, (OblaTec.BusinessSuite.Sales.Documents.DocumentBase)sbi, sourceLine, targetLine);

            base.OnItemCreated(tbi, sbi, sourceLine, targetLine);
        }

        protected override void OnBeforeDocumentItemExport(Table t, ItemTranslatorInfo iti)
        {
            base.OnBeforeDocumentItemExport(t, iti);

            // Runs after the base export step, on the same table.
            this.ConversionService.SetParentSubtotalLine(t, iti);
        }

        protected override void OnAfterDocumentItemImport(BusinessItem tbi, BusinessItem sbi, ItemTranslatorInfo iti, DBScript dbs)
        {
            // Clears the service's subtotal mapping for this item before the base import handling
            // runs.
            this.ConversionService.CleanupSubtotalLineMapping(iti);
            base.OnAfterDocumentItemImport(tbi, sbi, iti, dbs);
        }

        protected override void AddDefaultHandlers()
        {
            base.AddDefaultHandlers();

            // Added after the base handlers and removed before them in RemoveDefaultHandlers, so
            // the two orders mirror each other.
            this.AfterCreateDocumentDelegate +=
                AfterDocumentCopy_ContractToCollectiveInvoice;
        }

        protected override void RemoveDefaultHandlers()
        {
            this.AfterCreateDocumentDelegate -=
                AfterDocumentCopy_ContractToCollectiveInvoice;

            base.RemoveDefaultHandlers();
        }

        private void AfterDocumentCopy_ContractToCollectiveInvoice(SalesPurchaseBase.Documents.DocumentBase tbi, SalesPurchaseBase.Documents.DocumentBase sbi)
        {
            // Only a non-zero invoicing account overwrites the target account. This is why
            // AssertSourceDocumentProperties lets differing accounts through in that case.
            if (this.InvoicingAccountId != 0)
            {
                tbi.Properties["SalesDocument_Account_ID"].Value = this.InvoicingAccountId;
            }
        }
    }
}
