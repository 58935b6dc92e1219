/*
 * Sets a customer payment order to the sales Closed status and queues the save in the caller's DB
 * script. Because the current status is never read, an order that is already Closed is simply
 * written again.
 */
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Business.Finance.Processing.Commands;
using static Nortavex.Business.Constants.Sales;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    /// <summary>
    /// Closes a customer payment order without checking its current status.
    /// </summary>
    public class SetDebtorPaymentOrderStatusClosedCommandHandler : CommandHandlerBase<SetDebtorPaymentOrderStatusClosedCommand>
    {
        public SetDebtorPaymentOrderStatusClosedCommandHandler (OblaTec.BW2Browser.Portal portal)
            : base(portal)
        {
        }

        public override void Handle(SetDebtorPaymentOrderStatusClosedCommand command, ProcessingContext context)
        {
            // No object type is given, so the id alone chooses the item that is opened.
            BusinessItem paymentOrder = this.Portal.OpenItem(command.PaymentOrderId, BusinessItem.OpenStyle.OpenForWrite, null);
            try
            {
                // Uses the sales dimension, not the purchase one used for supplier orders.
                paymentOrder.Properties["PaymentOrder_Status_Dimension_ID"].ManagedValue = Constants.Sales.Dimensions.PaymentOrderStatusClosed.Id;
                paymentOrder.SaveAndCloseToDBScript(context.DbScript, false);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(paymentOrder);
            }
        }
    }
}
