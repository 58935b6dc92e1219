/*
 * Holds no state and provides two checks. Each one confirms that the document behind a payment
 * order item is still in the expected combination of three status dimensions. If any one of the
 * three differs, it throws a LocalizableException with the key "PaymentOrderItemsInWrongStatus".
 * The creditor check reads purchase document properties and the debtor check reads sales document
 * properties.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class PaymentOrderItemDocumentValidator
    {
        /// <summary>
        /// Requires all three of these on the purchase document: status Released, invoice status
        /// InPaymentOrder, and edit status Released.
        /// </summary>
        public void AssertCreditorDocumentStatusInPaymentOrder(BusinessItem biDocument)
        {
            if(biDocument.Properties["PurchaseDocument_Status_Dimension_ID"].ValueAsInt64 != Constants.Purchase.Dimensions.DocumentStatusReleased.Id 
                || biDocument.Properties["PurchaseDocument_Invoice_Status_Dimension_ID"].ValueAsInt64 != Constants.Purchase.Dimensions.InvoiceStatusInPaymentOrder.Id 
                || biDocument.Properties["PurchaseDocument_Edit_Status_Dimension_ID"].ValueAsInt64 != Constants.Purchase.Dimensions.EditStatusReleased.Id)
            {
                throw new Nortavex.LocalizableException("PaymentOrderItemsInWrongStatus",
                    "Cannot process the payment order item. There are remaining order positions with corresponding document in wrong status");
            }
        }
        
        /// <summary>
        /// Requires all three of these on the sales document: status Debtor, remittance status
        /// InPaymentOrder, and edit status Released.
        /// </summary>
        public void AssertDebtorDocumentStatusInPaymentOrder(BusinessItem biDocument)
        {
            if(biDocument.Properties["SalesDocument_Status_Dimension_ID"].ValueAsInt64 != Constants.Sales.Dimensions.DocumentStatusDebtor.Id
                || biDocument.Properties["SalesDocument_Remittance_Status_Dimension_ID"].ValueAsInt64 != Constants.Sales.Dimensions.RemittanceStatusInPaymentOrder.Id
                || biDocument.Properties["SalesDocument_Edit_Status_Dimension_ID"].ValueAsInt64 != Constants.Sales.Dimensions.EditStatusReleased.Id)
            {
                throw new Nortavex.LocalizableException("PaymentOrderItemsInWrongStatus",
                    "Cannot process the payment order item. There are remaining order positions with corresponding document in wrong status");
            }
        }
 

    }
}
