/*
 * Turns a precomputed difference tree into a new sales invoice or credit note whose source
 * document is a contract version. The constructor picks the target document type from isCreditNote
 * and rejects an empty difference. CreateDifferentialDocument then runs the base conversion on the
 * one source document named by Difference.DocumentId. During that conversion the overridden
 * CopyDocumentItems does not copy the source lines; it writes lines built from the Difference tree
 * into the conversion's DBScript. The after-create handler fills the header through
 * ContractToInvoiceConversionHandler. Price and discount signs are flipped according to
 * IsCreditNote, so one difference can feed either document type.
 */
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Sales.Documents;
using OblaTec.BusinessSuite.SalesPurchaseBase.Documents;
using DocumentBase = OblaTec.BusinessSuite.Sales.Documents.DocumentBase;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using System;
using System.Collections.Generic;
using Nortavex.Business;
using static Nortavex.Business.Constants.Sales;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Sales.Contracts
{
    public class ContractVersionToDifferentialDocumentConversion : OblaTec.BusinessSuite.Sales.Documents.SalesDocumentConversion
    {
        /// <summary>
        /// Passed unchanged to ContractToInvoiceConversionHandler in the after-create step.
        /// </summary>
        private int ActualInvoices { get; }

        private DateTime InvoiceDate { get; }

        /// <summary>
        /// Passed whole to the conversion handler, while placeholder text uses a start clamped to
        /// DifferenceStartDate.
        /// </summary>
        private DateTimeInterval Period { get; }

        /// <summary>
        /// Lower bound for the period start shown in placeholder text.
        /// </summary>
        private DateTime DifferenceStartDate { get; }

        /// <summary>
        /// Root of the difference tree: its DocumentId names the source contract version, and its
        /// ChildItems become the new document's lines.
        /// </summary>
        private DocumentDifferenceCalculator.DocumentSumItem Difference { get; }

        /// <summary>
        /// Decides both the target object type in the base constructor call and the sign of every
        /// price and discount written.
        /// </summary>
        private bool IsCreditNote { get; }

        public ContractVersionToDifferentialDocumentConversion(Portal portal, DocumentDifferenceCalculator.DocumentSumItem difference, int actualInvoices, DateTime invoiceDate, DateTimeInterval period, DateTime differenceStartDate, bool isCreditNote)
            : base(portal.Application, portal, Objects.ContractVersion.Guid, isCreditNote ? Objects.CreditNote.Guid : Objects.Invoice.Guid)
        {
            // Checked before any property is set, so an empty difference leaves no half-built
            // converter.
            if (difference.IsEmpty)
            {
                throw new ArgumentException("Differential invoice can be created from a non-empty difference");
            }

            Difference = difference;
            ActualInvoices = actualInvoices;
            InvoiceDate = invoiceDate;
            Period = period;
            DifferenceStartDate = differenceStartDate;
            IsCreditNote = isCreditNote;
        }

        /// <summary>
        /// Converts exactly one source document, the contract version the difference was computed
        /// from, and returns the base conversion's string result.
        /// </summary>
        public string CreateDifferentialDocument()
        {
            return ConvertDocuments(new[] { Difference.DocumentId }, null, null);
        }

        protected override void AddDefaultHandlers()
        {
            base.AddDefaultHandlers();

            // Added after the base handlers, and RemoveDefaultHandlers detaches it before the base
            // ones, so adding and removing stay paired.
            this.AfterCreateDocumentDelegate += AfterDocumentCopy_ContractToInvoice;
        }

        protected override void RemoveDefaultHandlers()
        {
            this.AfterCreateDocumentDelegate -= AfterDocumentCopy_ContractToInvoice;

            base.RemoveDefaultHandlers();
        }

        /// <summary>
        /// tbi is the newly created target document and sbi is the source. The cast below throws
        /// InvalidCastException if the source is not a ContractVersion.
        /// </summary>
        private void AfterDocumentCopy_ContractToInvoice(OblaTec.BusinessSuite.SalesPurchaseBase.Documents.DocumentBase tbi, OblaTec.BusinessSuite.SalesPurchaseBase.Documents.DocumentBase sbi)
        {
            var contractVersion = (ContractVersion)sbi;
            // Clamps the start to the later of the two dates. For example, a monthly period
            // starting on the 1st with DifferenceStartDate on the 15th yields placeholder text
            // starting on the 15th.
            var periodStart = Period.Start < DifferenceStartDate ? DifferenceStartDate : Period.Start;
            // Placeholders use the clamped start, the unchanged period end, the medium text of the
            // contract's invoicing period and the target document's language culture.
            var replacePlaceholderService = new ReplaceAbonnementPlaceholderService(periodStart, Period.End, tbi.Portal.Cache.GetItemTextMedium(contractVersion.InvoicingPeriod.PeriodId), tbi.GetLanguageCulture());

            var handler = new ContractToInvoiceConversionHandler {
                SourceDocumentId = sbi.ID,
                ActualInvoices = ActualInvoices,
                InvoiceDate = InvoiceDate,
                Period = Period,
                AddressDocumentTo = sbi.Properties["SalesDocument_AddressDocumentTo"].ValueAsString,
                AddressDocumentCopyTo = sbi.Properties["SalesDocument_AddressDocumentCopyTo"].ValueAsString,
                ReplacePlaceholderService = replacePlaceholderService
            };
            handler.UpdateInvoice(tbi);
        }

        /// <summary>
        /// Ignores quantityCorrections and lineRestrictions and never reads the source lines. Every
        /// line comes from Difference, starting at the root with an empty parent, so top-level
        /// lines get no parent link.
        /// </summary>
        protected override void CopyDocumentItems(OblaTec.BusinessSuite.SalesPurchaseBase.Documents.DocumentBase sbi, OblaTec.BusinessSuite.SalesPurchaseBase.Documents.DocumentBase tbi, Dictionary<long, decimal> quantityCorrections, List<long> lineRestrictions, DBScript dbs)
        {
            CreateItems(dbs, (DocumentBase)tbi, Difference, ItemUniqueId.Empty);
        }

        /// <summary>
        /// Walks the tree depth-first. Each level numbers its children from 1 in tree order. A sum
        /// node first becomes a subtotal line and then recurses with that line's id as the parent.
        /// Example: root children [product, sum{discount}] give product order 1, subtotal order 2,
        /// and the discount order 1 under the subtotal.
        /// </summary>
        private void CreateItems(DBScript dbs, DocumentBase biInvoice, DocumentDifferenceCalculator.DocumentSumItem node, ItemUniqueId parentUniqueId)
        {
            var nodeOrder = 1;
            foreach (var item in node.ChildItems)
            {
                if (item.IsLeaf)
                {
                    if (item is DocumentDifferenceCalculator.DocumentProductItem productItem)
                    {
                        CreateProductItem(dbs, biInvoice, productItem, parentUniqueId, nodeOrder++);
                    }
                    else if (item is DocumentDifferenceCalculator.DocumentDiscountItem discountItem)
                    {
                        CreateDiscountItem(dbs, biInvoice, discountItem, parentUniqueId, nodeOrder++);
                    }
                    else if (item is DocumentDifferenceCalculator.DocumentDocumentDiscountItem documentDiscountItem)
                    {
                        CreateDocumentDiscountItem(dbs, biInvoice, documentDiscountItem, parentUniqueId, nodeOrder++);
                    }
                    else
                    {
                        // A leaf of any other type aborts the conversion.
                        throw new NotImplementedException(String.Format("Type {0} is not supported", item.GetType()));
                    }
                }
                else
                {
                    var itemUniqueId = CreateSumItem(dbs, biInvoice, item, parentUniqueId, nodeOrder++);
                    // Assumes every non-leaf is a DocumentSumItem; any other non-leaf type throws
                    // InvalidCastException here.
                    CreateItems(dbs, biInvoice, (DocumentDifferenceCalculator.DocumentSumItem)item, itemUniqueId);
                }
            }
        }

        /// <summary>
        /// The subtotal line carries only the document link, parent link, name and order. Its
        /// returned UniqueId becomes the parent of the lines beneath it.
        /// </summary>
        private ItemUniqueId CreateSumItem(DBScript dbs, DocumentBase biInvoice, DocumentDifferenceCalculator.DocumentItem item, ItemUniqueId parentUniqueId, int nodeOrder)
        {
            var bItem = biInvoice.CreateItem(Objects.SubtotalLine.Guid, false);

            // Links go through ResolveID on UniqueIds rather than stored IDs, because all lines
            // are only queued in the DBScript.
            bItem.Properties["SalesDocumentItem_SalesDocument_ID"].ManagedValue = new ResolveID(biInvoice.UniqueId);
            if (!parentUniqueId.IsEmpty)
            {
                // Top-level lines leave the parent property unset.
                bItem.Properties["SalesDocumentItem_Parent_SalesDocumentItem_ID"].ManagedValue = new ResolveID(parentUniqueId);
            }
            bItem.Properties["SalesDocumentItem_Name"].ManagedValue = item.Name;
            bItem.Properties["SalesDocumentItem_NodeOrder"].ManagedValue = nodeOrder;

            // Queued in the script rather than saved directly.
            bItem.SaveAndCloseToDBScript(dbs, false);

            return bItem.UniqueId;
        }

        private ItemUniqueId CreateProductItem(DBScript dbs, DocumentBase biInvoice, DocumentDifferenceCalculator.DocumentProductItem productItem, ItemUniqueId parentUniqueId, int nodeOrder)
        {
            var bItem = biInvoice.CreateItem(Objects.ProductLine.Guid, false);

            bItem.Properties["SalesDocumentItem_SalesDocument_ID"].ManagedValue = new ResolveID(biInvoice.UniqueId);
            if (!parentUniqueId.IsEmpty)
            {
                bItem.Properties["SalesDocumentItem_Parent_SalesDocumentItem_ID"].ManagedValue = new ResolveID(parentUniqueId);
            }
            bItem.Properties["SalesDocumentItem_Product_ID"].ManagedValue = productItem.ProductId;
            bItem.Properties["SalesDocumentItem_ProductVariant_ID"].ManagedValue = productItem.ProductVariantId;
            bItem.Properties["SalesDocumentItem_Warehouse_ID"].ManagedValue = productItem.WarehouseId;
            bItem.Properties["SalesDocumentItem_FinancialAccount_ID"].ManagedValue = productItem.FinancialAccountID;
            bItem.Properties["SalesDocumentItem_Taxcode_ID"].ManagedValue = productItem.TaxCodeId;
            bItem.Properties["SalesDocumentItem_Name"].ManagedValue = productItem.Name;
            bItem.Properties["SalesDocumentItem_Quantity"].ManagedValue = productItem.Quantity;
            // A credit note negates the price: a difference price of 100 is written as -100.
            bItem.Properties["SalesDocumentItem_Prize"].ManagedValue = IsCreditNote ? -productItem.Price : productItem.Price;
            bItem.Properties["SalesDocumentItem_DiscountPercent"].ManagedValue = productItem.DiscountPercent;
            bItem.Properties["SalesDocumentItem_NodeOrder"].ManagedValue = nodeOrder;

            bItem.SaveAndCloseToDBScript(dbs, false);

            return bItem.UniqueId;
        }

        private ItemUniqueId CreateDiscountItem(DBScript dbs, DocumentBase biInvoice, DocumentDifferenceCalculator.DocumentDiscountItem discountItem, ItemUniqueId parentUniqueId, int nodeOrder)
        {
            var bItem = biInvoice.CreateItem(Objects.SubtotalDiscountLine.Guid, false);

            bItem.Properties["SalesDocumentItem_SalesDocument_ID"].ManagedValue = new ResolveID(biInvoice.UniqueId);
            if (!parentUniqueId.IsEmpty)
            {
                bItem.Properties["SalesDocumentItem_Parent_SalesDocumentItem_ID"].ManagedValue = new ResolveID(parentUniqueId);
            }
            bItem.Properties["SalesDocumentItem_FinancialAccount_ID"].ManagedValue = discountItem.FinancialAccountID;
            bItem.Properties["SalesDocumentItem_Taxcode_ID"].ManagedValue = discountItem.TaxCodeId;
            bItem.Properties["SalesDocumentItem_Name"].ManagedValue = discountItem.Name;
            // The discount uses the opposite sign to the price. An amount of 10 is written as -10
            // on an invoice and as 10 on a credit note.
            bItem.Properties["SalesDocumentItem_Discount"].ManagedValue = IsCreditNote ? discountItem.Amount : -discountItem.Amount;
            bItem.Properties["SalesDocumentItem_DiscountPercent"].ManagedValue = discountItem.Percent;
            bItem.Properties["SalesDocumentItem_NodeOrder"].ManagedValue = nodeOrder;

            bItem.SaveAndCloseToDBScript(dbs, false);

            return bItem.UniqueId;
        }

        private ItemUniqueId CreateDocumentDiscountItem(DBScript dbs, DocumentBase biInvoice, DocumentDifferenceCalculator.DocumentDocumentDiscountItem discountItem, ItemUniqueId parentUniqueId, int nodeOrder)
        {
            var bItem = biInvoice.CreateItem(Objects.DocumentDiscountLine.Guid, false);

            bItem.Properties["SalesDocumentItem_SalesDocument_ID"].ManagedValue = new ResolveID(biInvoice.UniqueId);
            if (!parentUniqueId.IsEmpty)
            {
                bItem.Properties["SalesDocumentItem_Parent_SalesDocumentItem_ID"].ManagedValue = new ResolveID(parentUniqueId);
            }
            bItem.Properties["SalesDocumentItem_FinancialAccount_ID"].ManagedValue = discountItem.FinancialAccountID;
            bItem.Properties["SalesDocumentItem_Taxcode_ID"].ManagedValue = discountItem.TaxCodeId;
            // Carries the discount's ProductGroupId; only document discount lines set this
            // property.
            bItem.Properties["SalesDocumentItem2_Item01_Item_ID"].ManagedValue = discountItem.ProductGroupId;
            bItem.Properties["SalesDocumentItem_Name"].ManagedValue = discountItem.Name;
            // Same sign rule as CreateDiscountItem.
            bItem.Properties["SalesDocumentItem_Discount"].ManagedValue = IsCreditNote ? discountItem.Amount : -discountItem.Amount;
            bItem.Properties["SalesDocumentItem_DiscountPercent"].ManagedValue = discountItem.Percent;
            bItem.Properties["SalesDocumentItem_NodeOrder"].ManagedValue = nodeOrder;

            bItem.SaveAndCloseToDBScript(dbs, false);

            return bItem.UniqueId;
        }
    }
}
