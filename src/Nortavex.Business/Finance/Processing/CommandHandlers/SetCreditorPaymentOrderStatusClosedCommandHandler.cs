/*
 * Closes a creditor payment order by setting its status to Closed and saving it through
 * context.DbScript, with the opened item closed in every case.
 */
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Business.Finance.Processing.Commands;
using static Nortavex.Business.Constants.Purchase;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class SetCreditorPaymentOrderStatusClosedCommandHandler : CommandHandlerBase<SetCreditorPaymentOrderStatusClosedCommand>
    {
        public SetCreditorPaymentOrderStatusClosedCommandHandler (OblaTec.BW2Browser.Portal portal)
            : base(portal)
        {
        }

        public override void Handle(SetCreditorPaymentOrderStatusClosedCommand command, ProcessingContext context)
        {
            // The order is opened by id alone with no object type, and its current status is not
            // checked, so it moves to Closed from any prior status.
            BusinessItem paymentOrder = this.Portal.OpenItem(command.PaymentOrderId, BusinessItem.OpenStyle.OpenForWrite, null);
            try
            {
                paymentOrder.Properties["PaymentOrder_Status_Dimension_ID"].ManagedValue = Constants.Purchase.Dimensions.PaymentOrderStatusClosed.Id;
                paymentOrder.SaveAndCloseToDBScript(context.DbScript, false);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(paymentOrder);
            }
        }
    }
}
