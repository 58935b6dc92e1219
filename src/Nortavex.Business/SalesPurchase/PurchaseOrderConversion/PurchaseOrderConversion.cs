/*
 * Creates a purchase order from selected lines of a sales document and writes every change into
 * one transactional database script. ConvertDocument opens the script, has
 * ConvertPurchaseOrderToDBScript fill it, runs it, and swaps the new order's temporary identifier
 * for the one resolved from the result. ConvertPurchaseOrderToDBScript works in a fixed order. It
 * loads supplier captions into a shared field, builds and saves the order header, then copies each
 * requested line together with a relation record. Last, it refreshes the order totals and closes
 * the order. Empty virtual hooks around these steps let subclasses add work without rewriting the
 * sequence.
 */
using OblaTec.BusinessSuite.Purchase.Documents;
using OblaTec.BusinessSuite.Sales.Documents;
using OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Items;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Nortavex.Business;
using Nortavex.BW2Client.Extensions;
using Nortavex.ObjectModel;
using System;
using System.Collections.Generic;
using System.Linq;
using SalesPurchaseDocumentBase = OblaTec.BusinessSuite.SalesPurchaseBase.Documents.DocumentBase;
using DocumentBase = OblaTec.BusinessSuite.Sales.Documents.DocumentBase;
using Order = OblaTec.BusinessSuite.Purchase.Documents.Order;

namespace Nortavex.Business.SalesPurchase.PurchaseOrderConversion
{
    public class PurchaseOrderConversion : IPurchaseOrderConversion
    {

        /// <summary>
        ///     Contains ProductVariantId-ProductVariantAccount_Caption pairs related to the supplier identified by the supplierId
        /// </summary>
        protected Dictionary<long, string> supplierProductCaptions;

        protected readonly Portal portal;

        public PurchaseOrderConversion(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Keys of quantities are sales document line ids and values are the quantities to order.
        /// The returned id carries the database id assigned when the script ran.
        /// </summary>
        public virtual ItemUniqueId ConvertDocument(
            long salesDocumentId,
            Dictionary<long, decimal> quantities,
            PurchaseOrderConversionParameters parameters)
        {
            var targetId = ItemUniqueId.Empty;

            using (var dbs = portal.CreateDBScript())
            {
                // The transaction opens here and is committed when the script executes, so the
                // header, lines, relations and source update are applied together.
                dbs.AddBeginTransaction();
                dbs.AddCommitAllTransactionsOnExecute();

                // Over 100 lines (e.g. 150) switches execution to the server and raises the
                // timeout by 30000. A null map passes this check but fails later in
                // ConvertPurchaseOrderToDBScript.
                if (quantities != null && quantities.Count > 100)
                {
                    dbs.ExecuteOnServer = true;
                    dbs.Timeout += 30000;
                }

                // At this point the order has no database id yet; the script refers to it through
                // its GUID until execution.
                targetId = ConvertPurchaseOrderToDBScript(salesDocumentId, quantities, parameters, dbs);

                var rs = dbs.Execute();
                // The database id is looked up in the execution result by the order's GUID, while
                // Boid and Guid are kept from the script-time id.
                targetId = new ItemUniqueId(dbs.GetResolvedID(rs, targetId.Guid), targetId.Boid, targetId.Guid);
            }

            return targetId;
        }

        public virtual ItemUniqueId ConvertPurchaseOrderToDBScript(
            long salesDocumentId, 
            Dictionary<long, decimal> quantities, 
            PurchaseOrderConversionParameters parameters, 
            DBScript dbs)
        {
            // An empty map is rejected before any item is opened or created; a null map throws
            // from Any itself.
            if (!quantities.Any())
            {
                throw new ArgumentException("List of items cannot be empty");
            }

            // Loaded before any line is copied because CopyDocumentItemTexts consults it for every
            // line.
            supplierProductCaptions = LoadSupplierProductCaptions(quantities.Keys, parameters.SupplierId);

            Order targetPurchaseOrder = null;
            // The source document is always closed in the finally block, whether conversion
            // succeeds or throws.
            DocumentBase sourceSalesDocument = (DocumentBase)portal.OpenItem(salesDocumentId);
            int salesDocumentNumber = 0;
            try
            {
                // Used only for the log message; it stays 0 if reading it fails.
                salesDocumentNumber = sourceSalesDocument.Properties["SalesDocument_Number"].ValueAsInt32;

                targetPurchaseOrder = CreateTargetDocument(sourceSalesDocument, parameters);
                OnAfterCreateDocument(targetPurchaseOrder, sourceSalesDocument, parameters);

                // The header goes into the script before the lines, which point back to it through
                // a ResolveID of its UniqueId.
                targetPurchaseOrder.SaveToDBScript(dbs);

                OnBeforeCopyItems(targetPurchaseOrder, sourceSalesDocument, quantities, parameters, dbs);

                CopyDocumentItems(targetPurchaseOrder, sourceSalesDocument, quantities, parameters, dbs);

                OnAfterCopyItems(targetPurchaseOrder, sourceSalesDocument, quantities, parameters, dbs);

                // The source document is written to the script only if it reports pending changes;
                // otherwise it is just closed in finally.
                if (sourceSalesDocument.NeedsSave())
                {
                    sourceSalesDocument.SaveAndCloseToDBScript(dbs);
                }
            }
            catch (Exception ex)
            {
                // Logs both the number and the id, then rethrows so the caller never executes a
                // partially built script.
                portal.Trace.Log(ex, $"Conversion failed for document {salesDocumentNumber} / {salesDocumentId}: {ex.Message}", this);
                throw;
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(sourceSalesDocument);
            }

            // Totals are recalculated inside the script; the order is referenced by a resolver
            // string because its database id is unknown until execution.
            SalesPurchaseDocumentBase.RefreshAmounts(dbs, "Purchase", ResolveID.GetResolverString(dbs, targetPurchaseOrder.GUID));

            targetPurchaseOrder.CloseToDBScript(dbs);
            return targetPurchaseOrder.UniqueId;
        }

        /// <summary>
        /// Company and site come from the sales document, supplier and project from the parameters.
        /// Warehouse, delivery account and delivery text are set only when present; otherwise the
        /// new order keeps its own defaults.
        /// </summary>
        protected virtual Order CreateTargetDocument(
            DocumentBase sbi,
            PurchaseOrderConversionParameters parameters)
        {
            var tbi = (Order)portal.CreateItem(Constants.Purchase.Objects.Order.Guid);

            tbi.Properties["PurchaseDocument_Company_ID"].ManagedValue = sbi.Properties["SalesDocument_Company_ID"].ValueAsInt64;
            tbi.Properties["PurchaseDocument_CompanySite_ID"].ManagedValue = sbi.Properties["SalesDocument_CompanySite_ID"].ValueAsInt64;

            tbi.Properties["PurchaseDocument_Account_ID"].ManagedValue = parameters.SupplierId;

            if (parameters.RequiresDelivery)
            {
                tbi.Properties["PurchaseDocument_Warehouse_ID"].ManagedValue = parameters.WarehouseId;
            }

            tbi.Properties["PurchaseDocument_Project_ID"].ManagedValue = parameters.ProjectId;

            // Zero means no delivery account was chosen.
            if (parameters.DeliveryAddressId != 0)
            {
                tbi.Properties["PurchaseDocument_AddressDeliveryNoteTo_Account_ID"].ManagedValue = parameters.DeliveryAddressId;
            }

            if (!string.IsNullOrEmpty(parameters.DeliveryAddress))
            {
                tbi.Properties["PurchaseDocument_AddressDeliveryNoteTo"].ManagedValue = parameters.DeliveryAddress;
            }

            return tbi;
        }

        protected virtual void OnAfterCreateDocument(
            Order tbi,
            DocumentBase sbi,
            PurchaseOrderConversionParameters parameters)
        {
        }

        protected virtual void OnBeforeCopyItems(
            Order tbi, 
            DocumentBase sbi, 
            Dictionary<long, decimal> quantities,
            PurchaseOrderConversionParameters parameters, 
            DBScript dbs)
        {
        }

        /// <summary>
        /// Lines are processed in the dictionary's enumeration order. Each source line is closed in
        /// finally, even when copying it throws.
        /// </summary>
        protected virtual void CopyDocumentItems(
            Order tbi, 
            DocumentBase sbi, 
            Dictionary<long, decimal> quantities, 
            PurchaseOrderConversionParameters parameters,
            DBScript dbs)
        {
            foreach (var sourceLineId in quantities.Keys)
            {
                BusinessItem sourceLine = null;
                try
                {
                    sourceLine = sbi.OpenItem(sourceLineId);
                    CopyDocumentItem(sbi, tbi, sourceLine, parameters, quantities[sourceLineId], dbs);
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(sourceLine);
                }
            }
        }

        protected virtual void OnAfterCopyItems(
            Order tbi,
            DocumentBase sbi, 
            Dictionary<long, decimal> quantities,
            PurchaseOrderConversionParameters parameters,
            DBScript dbs)
        {
        }

        /// <summary>
        /// The requested quantity may equal but not exceed the sales line quantity. For example, a
        /// line of 5 accepts 5 or 3 but rejects 7 with an ArgumentException. On success, the new
        /// line and its relation record are both added to the script.
        /// </summary>
        protected virtual void CopyDocumentItem(
            SalesPurchaseDocumentBase sbi,
            SalesPurchaseDocumentBase tbi,
            BusinessItem sourceLine,
            PurchaseOrderConversionParameters parameters,
            decimal quantity,
            DBScript dbs)
        {
            if (sourceLine.Properties["SalesDocumentItem_Quantity"].ValueAsDecimal < quantity)
            {
                throw new ArgumentException("quantity");
            }

            var targetLine = (ProductBase)tbi.CreateItem(Constants.Purchase.Objects.ProductLine.Guid);
            targetLine.UseProductSalesDescriptionInPurchaseDocuments = Constants.Purchase.Registry.BlockProductSalesDocumentDescriptionInPurchaseDocuments.Value;

            // The parent link uses a ResolveID because the header's database id is assigned only
            // when the script runs.
            targetLine.Properties["PurchaseDocumentItem_PurchaseDocument_ID"].ManagedValue = new ResolveID(tbi.UniqueId);
            // Copying the node order keeps purchase lines in the same sequence as the sales lines.
            targetLine.Properties["PurchaseDocumentItem_NodeOrder"].ManagedValue = sourceLine.Properties["SalesDocumentItem_NodeOrder"].Value;
            targetLine.Properties["PurchaseDocumentItem_ProductVariant_ID"].ManagedValue = sourceLine.Properties["SalesDocumentItem_ProductVariant_ID"].ValueAsInt64;
            targetLine.Properties["PurchaseDocumentItem_Product_ID"].ManagedValue = sourceLine.Properties["SalesDocumentItem_Product_ID"].ValueAsInt64;
            // The quantity comes from the caller's map, not from the sales line.
            targetLine.Properties["PurchaseDocumentItem_Quantity"].ManagedValue = quantity;
            targetLine.Properties["PurchaseDocumentItem_RequiresDelivery"].ManagedValue = sourceLine.Properties["SalesDocumentItem_RequiresDelivery"].ValueAsBoolean;

            // Texts are set before OnItemCreated, so an override sees them and can change them.
            CopyDocumentItemTexts(sourceLine, targetLine, parameters);

            OnItemCreated(tbi, sbi, sourceLine, targetLine);

            // The relation record links the sales line id to the new purchase line and is saved
            // after that line, which it references by ResolveID.
            var itemAdditionalRelation = portal.CreateItem(Constants.Common.Objects.AdditionalRelation.Guid);
            itemAdditionalRelation.Properties["ItemAdditionalRelation_Item_ID"].ManagedValue = sourceLine.ID;
            itemAdditionalRelation.Properties["ItemAdditionalRelation_Related_Item_ID"].ManagedValue = new ResolveID(targetLine.UniqueId);

            targetLine.SaveAndCloseToDBScript(dbs);
            itemAdditionalRelation.SaveAndCloseToDBScript(dbs);
        }

        /// <summary>
        /// The description is copied only when the target is still empty and the registry flag is
        /// off. The name is always copied. Name2 is copied only when the supplier has no caption
        /// for the line's variant.
        /// </summary>
        protected virtual void CopyDocumentItemTexts(
            BusinessItem sourceLine, 
            BusinessItem targetLine,
            PurchaseOrderConversionParameters parameters)
        {
            if (targetLine.Properties["PurchaseDocumentItem_Description"].IsEmpty &&
                !Constants.Purchase.Registry.BlockProductSalesDocumentDescriptionInPurchaseDocuments.Value)
            {
                targetLine.Properties["PurchaseDocumentItem_Description"].ManagedValue =
                    sourceLine.Properties["SalesDocumentItem_Description"].ValueAsString;
            }

            targetLine.Properties["PurchaseDocumentItem_Name"].ManagedValue =
                sourceLine.Properties["SalesDocumentItem_Name"].ValueAsString;

            var productVariantId = sourceLine.Properties["SalesDocumentItem_ProductVariant_ID"].ValueAsInt64;

            // For example, if variant 42 has a caption for this supplier, Name2 is left untouched;
            // otherwise it takes the sales line's Name2.
            if (!supplierProductCaptions.ContainsKey(productVariantId))
            {
                targetLine.Properties["PurchaseDocumentItem_Name2"].ManagedValue =
                    sourceLine.Properties["SalesDocumentItem_Name2"].ValueAsString;
            }
        }

        protected virtual void OnItemCreated(
            SalesPurchaseDocumentBase tbi, 
            SalesPurchaseDocumentBase sbi, 
            BusinessItem sourceLine, 
            BusinessItem targetLine)
        {
        }

        /// <summary>
        /// Joins the supplier's variant records with the requested sales lines and keeps only
        /// non-empty captions, so variants with a blank caption still get Name2 copied. DISTINCT
        /// applies to the id and caption pair, so a variant with two different captions for this
        /// supplier makes ToDictionary throw.
        /// </summary>
        private Dictionary<long, string> LoadSupplierProductCaptions(IEnumerable<long> salesDocumentItemIds, long supplierId)
        {
            string sql = string.Format(@"SELECT DISTINCT SalesDocumentItem_ProductVariant_ID, ProductVariantAccount_Caption
FROM terpProductsVariantsAccounts
JOIN terpSalesDocumentsItems ON SalesDocumentItem_ProductVariant_ID = ProductVariantAccount_ProductVariant_ID
WHERE ProductVariantAccount_Account_ID = {0}
AND SalesDocumentItem_ID IN ({1})", 
  supplierId,
  string.Join(",", salesDocumentItemIds));

            return portal.GetTableNoCacheUpdate(sql)
                .GetTableRows()
                .Select(r => new
                    {
                        ProductVariantId = Convert.ToInt64(r["SalesDocumentItem_ProductVariant_ID"]),
                        Text = Convert.ToString(r["ProductVariantAccount_Caption"])
                    })
                .Where(x => !string.IsNullOrEmpty(x.Text))
                .ToDictionary(x => x.ProductVariantId, x => x.Text);
        }
    }
}
