/*
 * Records a bank result on one customer payment order line. The order is opened for write only to
 * check that it is Released; it is never changed or saved here, just closed. The line is opened
 * through the order and refused if it is already confirmed. Its status and message are then saved
 * into the caller's DB script, so nothing is written until that script runs.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Sales;
using Nortavex.Business.Finance.PaymentOrders;
using Nortavex.Business.Finance.Processing.Commands;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    /// <summary>
    /// Sales-side version of the supplier line handler, using SalesPaymentOrderItem fields and
    /// sales dimensions.
    /// </summary>
    public class SetDebtorPaymentOrderItemCommandHandler : CommandHandlerBase<SetPaymentOrderItemStatusCommand>
    {
        public SetDebtorPaymentOrderItemCommandHandler (OblaTec.BW2Browser.Portal portal)
            : base(portal)
        {
        }

        public override void Handle(SetPaymentOrderItemStatusCommand command, ProcessingContext context)
        {
            // Opened for write although it is only read here; the finally closes it even when the
            // status check throws.
            BusinessItem paymentOrder = this.Portal.OpenItem(command.PaymentOrderId, Objects.PaymentOrder.Id, BusinessItem.OpenStyle.OpenForWrite);
            try
            {
                var paymentOrderStatus = paymentOrder.Properties["PaymentOrder_Status_Dimension_ID"].ValueAsInt64;
                // Line statuses may only change while the order is Released; any other order
                // status throws.
                if (paymentOrderStatus != Constants.Sales.Dimensions.PaymentOrderStatusReleased.Id)
                {
                    throw new InvalidOperationException(
                        $"Payment order [{paymentOrder.Properties["PaymentOrder_Name"].ValueAsString}]" +
                        $" has status [{this.Portal.Cache.GetItemTextMedium(paymentOrderStatus)}]." +
                        " Modification of item statuses is allowed only for orders in status [Released]");
                }

                BusinessItem paymentOrderItem = paymentOrder.OpenItem(command.ItemId, Objects.PaymentOrderItem.Id, BusinessItem.OpenStyle.OpenForWrite);
                try
                {
                    // The stored integer is cast without a range check, so a value outside the
                    // enum simply fails both comparisons below.
                    var status = (PaymentOrderItemStatus)(paymentOrderItem.Properties["SalesPaymentOrderItem_Status"].ValueAsInt32);
                    // Completed and Rejected are final and cannot be confirmed again.
                    if (status == PaymentOrderItemStatus.SuccessfulAndConfirmed || status == PaymentOrderItemStatus.FailedAndConfirmed)
                    {
                        throw new InvalidOperationException($"Cannot confirm payment order item, it is already confirmed");
                    }

                    // The command's status is not checked, so a non-final status is stored too and
                    // the line can be set again later.
                    paymentOrderItem.Properties["SalesPaymentOrderItem_Status"].ManagedValue = (int)command.Status;
                    paymentOrderItem.Properties["SalesPaymentOrderItem_ErrorMessage"].ManagedValue = command.Message;
                    paymentOrderItem.SaveAndCloseToDBScript(context.DbScript, false);
                }
                finally
                {
                    // The line closes before the order's finally runs, the reverse of the order in
                    // which they were opened.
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
