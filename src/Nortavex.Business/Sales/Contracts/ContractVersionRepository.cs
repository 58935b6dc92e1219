/*
 * Reads contract versions, their debtor documents and their line items from the sales document
 * tables with SQL, and turns each result row into a business object. Contracts, versions, invoices
 * and credit notes all live in terpSalesDocuments and are linked through
 * SalesDocument_Abo_SalesDocument_ID: a version points to its contract and a debtor document
 * points to its version. The two debtor document loaders share one base query and only append a
 * filter. Debtor rows and version rows are both parsed by ParseVersionTableRow, which depends on
 * the column aliases the queries give.
 */
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.Sales.Contracts
{
    internal class ContractVersionRepository : IContractVersionRepository
    {
        /// <summary>
        /// Base query for debtor documents, formatted once per instance. It keeps invoices and
        /// credit notes that are not in the deleted edit status and whose parent is a contract
        /// version, and joins the version's contract to read its period start. The Contract_* and
        /// Version_* aliases must match those in the version query, because ParseVersionTableRow
        /// reads both. Callers append an AND clause, so the text must end inside the WHERE.
        /// </summary>
        private readonly string SelectVersionInvoicesSql = string.Format(
@"SELECT
tVersions.SalesDocument_Abo_SalesDocument_ID AS Contract_SalesDocument_ID
, tContracts.SalesDocument_Abo_DatePeriodStart AS Contract_SalesDocument_Abo_DatePeriodStart
, tVersions.SalesDocument_ID AS Version_SalesDocument_ID
, tVersions.SalesDocument_DateStart AS Version_SalesDocument_DateStart
, tVersions.SalesDocument_DateEnd AS Version_SalesDocument_DateEnd
, tInvoices.SalesDocument_ID AS Invoice_SalesDocument_ID
, tInvoices.SalesDocument_BOID AS Invoice_SalesDocument_BOID
, tInvoices.SalesDocument_Number AS Invoice_SalesDocument_Number
, tInvoices.SalesDocument_Abo_DatePeriodStart AS Invoice_Abo_DatePeriodStart
, tInvoices.SalesDocument_Abo_ActualInvoices AS Invoice_SalesDocument_Abo_ActualInvoices
, tInvoices.SalesDocument_Abo_Period_Dimension_ID AS Invoice_SalesDocument_Abo_Period_Dimension_ID
, tInvoices.SalesDocument_Edit_Status_Dimension_ID AS Invoice_SalesDocument_Edit_Status_Dimension_ID
FROM terpSalesDocuments tVersions
JOIN terpSalesDocuments tInvoices ON tInvoices.SalesDocument_Abo_SalesDocument_ID = tVersions.SalesDocument_ID
JOIN terpSalesDocuments tContracts ON tContracts.SalesDocument_ID = tVersions.SalesDocument_Abo_SalesDocument_ID
WHERE tInvoices.SalesDocument_Edit_Status_Dimension_ID <> {0}
AND tInvoices.SalesDocument_BOID IN ({1}, {2})
AND tVersions.SalesDocument_BOID = {3}",
Constants.Sales.Dimensions.EditStatusDeleted.Id,
Constants.Sales.Objects.Invoice.Id,
Constants.Sales.Objects.CreditNote.Id,
Constants.Sales.Objects.ContractVersion.Id);

        public ContractVersionRepository(Portal portal)
        {
            Portal = portal;
        }

        private Portal Portal { get; }

        public IEnumerable<ContractDebtorDocumentInfo> LoadVersionDebtorDocuments(long versionId)
        {
            // An id of 0 returns an empty list without querying.
            if (versionId == 0)
                return Enumerable.Empty<ContractDebtorDocumentInfo>();
            
            // Narrows the base query to the documents of one version; the CRLF puts the appended
            // condition on its own line of the SQL.
            var sql = SelectVersionInvoicesSql + string.Format("\r\nAND tVersions.SalesDocument_ID = {0}", versionId);
            // ToList runs the query here once, instead of again on every enumeration by the
            // caller.
            return Portal.GetTable(sql)
                .GetTableRows()
                .Select(r => ParseDebtorDocumentTableRow(r))
                .ToList();
        }

        public IEnumerable<ContractDebtorDocumentInfo> LoadAllDebtorDocuments(long contractId)
        {
            if (contractId == 0)
                return Enumerable.Empty<ContractDebtorDocumentInfo>();
            
            // Filters on the version's parent reference, which gives the documents of every
            // version of the contract.
            var sql = SelectVersionInvoicesSql + string.Format("\r\nAND tVersions.SalesDocument_Abo_SalesDocument_ID = {0}", contractId);
            return Portal.GetTable(sql)
                .GetTableRows()
                .Select(r => ParseDebtorDocumentTableRow(r))
                .ToList();
        }

        public IEnumerable<DocumentDifferenceCalculator.DocumentItem> LoadItems(long versionId)
        {
            // Reads only items with SalesDocumentItem_IncludeInSum = 1. The inner join drops items
            // without a row in terpSalesDocumentsItems2, and SalesDocumentItem2_Item01_Item_ID
            // comes from that table. Unlike the other loaders, an id of 0 is still queried.
            var sql = string.Format(
@"SELECT
SalesDocumentItem_ID
, SalesDocumentItem_BOID
, SalesDocumentItem_SalesDocument_ID
, SalesDocumentItem_Parent_SalesDocumentItem_ID
, SalesDocumentItem_Name
, SalesDocumentItem_Product_ID
, SalesDocumentItem_ProductVariant_ID
, SalesDocumentItem_Quantity
, SalesDocumentItem_Prize
, SalesDocumentItem_Discount
, SalesDocumentItem_DiscountPercent
, SalesDocumentItem_Amount
, SalesDocumentItem2_Item01_Item_ID
, SalesDocumentItem_Warehouse_ID
, SalesDocumentItem_FinancialAccount_ID
, SalesDocumentItem_Taxcode_ID
, SalesDocumentItem_NodeOrder
FROM terpSalesDocumentsItems
JOIN terpSalesDocumentsItems2 ON SalesDocumentItem2_ID = SalesDocumentItem_ID
WHERE SalesDocumentItem_SalesDocument_ID = {0}
AND SalesDocumentItem_IncludeInSum = 1",
                versionId);

            // Rows of an item type that ParseSalesDocumentItemTableRow does not map come back null
            // and are dropped here.
            return Portal.GetTable(sql)
                .GetTableRows()
                .Select(r => ParseSalesDocumentItemTableRow(r))
                .Where(i => i != null)
                .ToList();
        }

        /// <summary>
        /// Builds one debtor document from a row of the base query, with the version it belongs to
        /// parsed from the same row.
        /// </summary>
        private ContractDebtorDocumentInfo ParseDebtorDocumentTableRow(ITableRow r)
        {
            var invoicingPeriodId = System.Convert.ToInt64(r["Invoice_SalesDocument_Abo_Period_Dimension_ID"]);
            var currentPeriodStartDate = System.Convert.ToDateTime(r["Invoice_Abo_DatePeriodStart"]);
            // The document's period runs from its own period start to the NextPeriodEndDate that
            // ContractInvoicingPeriod derives from the period dimension and that start date.
            var invoicingPeriod = new ContractInvoicingPeriod(Portal, invoicingPeriodId, currentPeriodStartDate);
            var invoiceType = System.Convert.ToInt64(r["Invoice_SalesDocument_BOID"]);

            // DocumentType falls to CreditNote for any type other than Invoice, which fits because
            // the query admits only those two. IsClosed is true only for the closed edit status.
            var info = new ContractDebtorDocumentInfo
            {
                ContractId = System.Convert.ToInt64(r["Contract_SalesDocument_ID"]),
                Version = ParseVersionTableRow(r),                
                DocumentId = System.Convert.ToInt64(r["Invoice_SalesDocument_ID"]),
                DocumentNumber = System.Convert.ToInt32(r["Invoice_SalesDocument_Number"]),
                Period = new DateTimeInterval(currentPeriodStartDate, invoicingPeriod.NextPeriodEndDate),
                ActualInvoices = System.Convert.ToInt32(r["Invoice_SalesDocument_Abo_ActualInvoices"]),
                DocumentType = (invoiceType == Constants.Sales.Objects.Invoice.Id) ? ContractDebtorDocumentType.Invoice : ContractDebtorDocumentType.CreditNote,
                IsClosed = System.Convert.ToInt64(r["Invoice_SalesDocument_Edit_Status_Dimension_ID"]) == Constants.Sales.Dimensions.EditStatusClosed.Id,
            };

            return info;
        }

        /// <summary>
        /// Maps one item row to the DocumentItem subtype for its object type: product line,
        /// subtotal discount line, document discount line or subtotal line. Any other type yields
        /// null.
        /// </summary>
        private static DocumentDifferenceCalculator.DocumentItem ParseSalesDocumentItemTableRow(ITableRow r)
        {
            var itemObject = System.Convert.ToInt64(r["SalesDocumentItem_BOID"]);
            DocumentDifferenceCalculator.DocumentItem item = null;

            if (itemObject == Constants.Sales.Objects.ProductLine.Id)
            {
                // Price is read from the column spelled SalesDocumentItem_Prize.
                item = new DocumentDifferenceCalculator.DocumentProductItem
                {
                    ProductId = System.Convert.ToInt64(r["SalesDocumentItem_Product_ID"]),
                    ProductVariantId = System.Convert.ToInt64(r["SalesDocumentItem_ProductVariant_ID"]),
                    Quantity = System.Convert.ToDecimal(r["SalesDocumentItem_Quantity"]),
                    Price = System.Convert.ToDecimal(r["SalesDocumentItem_Prize"]),
                    DiscountPercent = System.Convert.ToDecimal(r["SalesDocumentItem_DiscountPercent"]),
                    WarehouseId = System.Convert.ToInt64(r["SalesDocumentItem_Warehouse_ID"]),
                    FinancialAccountID = System.Convert.ToInt64(r["SalesDocumentItem_FinancialAccount_ID"]),
                    TaxCodeId = System.Convert.ToInt64(r["SalesDocumentItem_Taxcode_ID"]),
                };
            }
            else if (itemObject == Constants.Sales.Objects.SubtotalDiscountLine.Id)
            {
                // A subtotal discount keeps amount, percent, account and tax code, but no product.
                item = new DocumentDifferenceCalculator.DocumentDiscountItem
                {
                    Amount = System.Convert.ToDecimal(r["SalesDocumentItem_Amount"]),
                    Percent = System.Convert.ToDecimal(r["SalesDocumentItem_DiscountPercent"]),
                    FinancialAccountID = System.Convert.ToInt64(r["SalesDocumentItem_FinancialAccount_ID"]),
                    TaxCodeId = System.Convert.ToInt64(r["SalesDocumentItem_Taxcode_ID"]),
                };
            }
            else if (itemObject == Constants.Sales.Objects.DocumentDiscountLine.Id)
            {
                // A document discount adds the product group read from the second item table.
                item = new DocumentDifferenceCalculator.DocumentDocumentDiscountItem
                {
                    Amount = System.Convert.ToDecimal(r["SalesDocumentItem_Amount"]),
                    Percent = System.Convert.ToDecimal(r["SalesDocumentItem_DiscountPercent"]),
                    ProductGroupId = System.Convert.ToInt64(r["SalesDocumentItem2_Item01_Item_ID"]),
                    FinancialAccountID = System.Convert.ToInt64(r["SalesDocumentItem_FinancialAccount_ID"]),
                    TaxCodeId = System.Convert.ToInt64(r["SalesDocumentItem_Taxcode_ID"]),
                };
            }
            else if (itemObject == Constants.Sales.Objects.SubtotalLine.Id)
            {
                // A subtotal has no values of its own, only the common fields set below.
                item = new DocumentDifferenceCalculator.DocumentSumItem();
            }

            // The common fields are filled for every mapped type; NodeOrder is read as a double.
            if (item != null)
            {
                item.Id = System.Convert.ToInt64(r["SalesDocumentItem_ID"]);
                item.DocumentId = System.Convert.ToInt64(r["SalesDocumentItem_SalesDocument_ID"]);
                item.ParentId = System.Convert.ToInt64(r["SalesDocumentItem_Parent_SalesDocumentItem_ID"]);
                item.Name = System.Convert.ToString(r["SalesDocumentItem_Name"]);
                item.NodeOrder = System.Convert.ToDouble(r["SalesDocumentItem_NodeOrder"]);
            }

            return item;
        }

        public IEnumerable<ContractVersionInfo> LoadAllVersions(long contractId)
        {
            // Single-contract form of the overload below.
            return LoadAllVersions(new [] { contractId });
        }

        public IEnumerable<ContractVersionInfo> LoadAllVersions(IEnumerable<long> contractIds)
        {
            // Returns empty when there are no ids or all are zero; otherwise every id, zeros
            // included, goes into the IN list.
            if (!contractIds.Where(id => id != 0).Any())
                return Enumerable.Empty<ContractVersionInfo>();
            
            // Although tVersions is left joined, the WHERE test on its BOID fails for a contract
            // without version rows, so such a contract returns no row. Each returned row is one
            // version.
            var sql = string.Format(
@"SELECT tContracts.SalesDocument_ID AS Contract_SalesDocument_ID
, tContracts.SalesDocument_Abo_DatePeriodStart AS Contract_SalesDocument_Abo_DatePeriodStart
, tVersions.SalesDocument_ID AS Version_SalesDocument_ID
, tVersions.SalesDocument_DateStart AS Version_SalesDocument_DateStart
, tVersions.SalesDocument_DateEnd AS Version_SalesDocument_DateEnd
FROM terpSalesDocuments tContracts
LEFT JOIN terpSalesDocuments tVersions ON tVersions.SalesDocument_Abo_SalesDocument_ID = tContracts.SalesDocument_ID
WHERE tContracts.SalesDocument_ID IN ({0})
AND tVersions.SalesDocument_BOID = {1}",
                string.Join(",", contractIds),
                Constants.Sales.Objects.ContractVersion.Id);

            return Portal.GetTable(sql)
                .GetTableRows()
                .Select(r => ParseVersionTableRow(r))
                .ToList();
        }

        /// <summary>
        /// Reads the shared Contract_* and Version_* aliases, so it serves both the version query
        /// and the debtor document query. ContractNextPeriodStartDate comes from the contract's
        /// period start.
        /// </summary>
        private ContractVersionInfo ParseVersionTableRow(ITableRow r)
        {
            return new ContractVersionInfo
            {
                ContractId = System.Convert.ToInt64(r["Contract_SalesDocument_ID"]),
                VersionId = System.Convert.ToInt64(r["Version_SalesDocument_ID"]),
                ContractNextPeriodStartDate = System.Convert.ToDateTime(r["Contract_SalesDocument_Abo_DatePeriodStart"]),
                StartDate = System.Convert.ToDateTime(r["Version_SalesDocument_DateStart"]),
                EndDate = System.Convert.ToDateTime(r["Version_SalesDocument_DateEnd"])
            };
        }
    }
}
