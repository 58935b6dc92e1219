/*
 * Marks a creditor payment draft as not paid and closes it, for the case where the draft belongs
 * to the given payment order. It opens the draft for writing and first checks its status through
 * PaymentOrderItemDocumentValidator. It then checks that the draft's payment order id matches the
 * command's id, and only after both checks pass does it change four fields. The save is added to
 * context.DbScript, and the finally block closes the item in every case, including when a check
 * throws.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using System;
using Nortavex.Business.Finance.Processing.Commands;
using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class SetCreditorPaymentDraftStatusNotPaidCommandHandler : CommandHandlerBase<SetCreditorPaymentDraftStatusNotPaidCommand>
    {
        /// <summary>
        /// The validator has no fields, so one instance per handler can be reused across calls.
        /// </summary>
        private PaymentOrderItemDocumentValidator paymentOrderItemDocumentValidator = new PaymentOrderItemDocumentValidator();

        public SetCreditorPaymentDraftStatusNotPaidCommandHandler(Portal portal) : base(portal)
        {
        }

        public override void Handle(SetCreditorPaymentDraftStatusNotPaidCommand command, ProcessingContext context)
        {
            var biDocument = Portal.OpenItem(command.DocumentId, Constants.Purchase.Objects.PaymentDraft.Id, BusinessItem.OpenStyle.OpenForWrite);
            try
            {
                // Throws unless the draft is released, in a payment order, and in the released
                // edit state. This runs before any property is changed.
                paymentOrderItemDocumentValidator.AssertCreditorDocumentStatusInPaymentOrder(biDocument);

                var paymentOrderId = biDocument.Properties["PurchaseDocument_PaymentOrder_ID"].ValueAsInt64;
                // This stops a draft that has been moved to a different payment order from being
                // reset by a command meant for another order.
                if (paymentOrderId != command.PaymentOrderId)
                {
                    throw new InvalidOperationException($"Document [{biDocument.Properties["PurchaseDocument_Number"]}] refers to payment order [{paymentOrderId}]."
                                    + $" Expecting [{command.PaymentOrderId}]");
                }

                // These four assignments move the draft out of the in-payment-order state that the
                // validator required. They set it to not paid, closed for editing, and document
                // status Closed.
                biDocument.Properties["PurchaseDocument_Paid"].ManagedValue = false;
                biDocument.Properties["PurchaseDocument_Invoice_Status_Dimension_ID"].ManagedValue = Constants.Purchase.Dimensions.InvoiceStatusNotPaid.Id;
                biDocument.Properties["PurchaseDocument_Edit_Status_Dimension_ID"].ManagedValue = Constants.Purchase.Dimensions.EditStatusClosed.Id;
                biDocument.Properties["PurchaseDocument_Status_Dimension_ID"].ManagedValue = Constants.Purchase.Dimensions.DocumentStatusClosed.Id;
            
                biDocument.SaveAndCloseToDBScript(context.DbScript);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(biDocument);
            }
        }
    }
}
