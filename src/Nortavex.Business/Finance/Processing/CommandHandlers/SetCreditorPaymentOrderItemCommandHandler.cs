/*
 * Sets the status and message of one item of a creditor payment order. Handle opens the order for
 * writing and allows changes only while the order is Released. It then opens the item through the
 * order, rejects items already in a confirmed state, writes the command's status and message, and
 * saves the item into context.DbScript. The order itself is only read and closed, never saved
 * here, and the nested finally blocks close the item before the order.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Purchase;
using Nortavex.Business.Finance.PaymentOrders;
using Nortavex.Business.Finance.Processing.Commands;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class SetCreditorPaymentOrderItemCommandHandler : CommandHandlerBase<SetPaymentOrderItemStatusCommand>
    {
        public SetCreditorPaymentOrderItemCommandHandler (OblaTec.BW2Browser.Portal portal)
            : base(portal)
        {
        }

        public override void Handle(SetPaymentOrderItemStatusCommand command, ProcessingContext context)
        {
            BusinessItem paymentOrder = this.Portal.OpenItem(command.PaymentOrderId, Objects.PaymentOrder.Id, BusinessItem.OpenStyle.OpenForWrite);
            try
            {
                var paymentOrderStatus = paymentOrder.Properties["PaymentOrder_Status_Dimension_ID"].ValueAsInt64;
                // Any status other than Released stops the handler before the item is opened. The
                // message shows that status's medium text from the portal cache.
                if (paymentOrderStatus != Constants.Purchase.Dimensions.PaymentOrderStatusReleased.Id)
                {
                    throw new InvalidOperationException(
                        $"Payment order [{paymentOrder.Properties["PaymentOrder_Name"].ValueAsString}]" +
                        $" has status [{this.Portal.Cache.GetItemTextMedium(paymentOrderStatus)}]." +
                        " Modification of item statuses is allowed only for orders in status [Released]");
                }

                BusinessItem paymentOrderItem = paymentOrder.OpenItem(command.ItemId, Objects.PaymentOrderItem.Id, BusinessItem.OpenStyle.OpenForWrite);
                try
                {
                    var status = (PaymentOrderItemStatus)(paymentOrderItem.Properties["PurchasePaymentOrderItem_Status"].ValueAsInt32);
                    // Both confirmed outcomes count as final, so a second confirmation of the same
                    // item is refused whatever status the command carries.
                    if (status == PaymentOrderItemStatus.SuccessfulAndConfirmed || status == PaymentOrderItemStatus.FailedAndConfirmed)
                    {
                        throw new InvalidOperationException($"Cannot confirm payment order item, it is already confirmed");
                    }

                    paymentOrderItem.Properties["PurchasePaymentOrderItem_Status"].ManagedValue = (int)command.Status;
                    // The command's message is written even for a successful status, replacing
                    // whatever text the item held before.
                    paymentOrderItem.Properties["PurchasePaymentOrderItem_ErrorMessage"].ManagedValue = command.Message;
                    paymentOrderItem.SaveAndCloseToDBScript(context.DbScript, false);
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(paymentOrderItem);
                }
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(paymentOrder);
            }
        }
    }
}
