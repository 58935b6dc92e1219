/*
 * Reverts a sales refund from a payment order to unpaid. After the validator check, the document's
 * payment order id must match the command's. The handler then clears the paid flag, sets the
 * not-paid remittance status, unlinks the payment order and queues the save into the DbScript.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static Nortavex.Business.Constants.Sales.Dimensions;
using Nortavex.Business.Finance.Processing.CommandHandlers;
using static Nortavex.Business.Constants.Sales.Objects;

namespace Nortavex.Business.Finance.Processing.Commands
{
	public class SetDebtorRefundStatusNotPaidCommandHandler : CommandHandlerBase<SetDebtorRefundStatusNotPaidCommand>
	{
		private readonly PaymentOrderItemDocumentValidator paymentOrderItemDocumentValidator = new PaymentOrderItemDocumentValidator();

		public SetDebtorRefundStatusNotPaidCommandHandler(Portal portal) : base(portal)
		{
		}

		public override void Handle(SetDebtorRefundStatusNotPaidCommand command, ProcessingContext context)
		{
			var document = Portal.OpenItem(command.DocumentId, Refund.Id, BusinessItem.OpenStyle.OpenForWrite);
			try
			{
				paymentOrderItemDocumentValidator.AssertDebtorDocumentStatusInPaymentOrder(document);

				var paymentOrderId = document.Properties["SalesDocument_PaymentOrder_ID"].ValueAsInt64;
				// A mismatch, such as a refund tied to order 42 under a command for order 17,
				// throws with the refund number before any property is changed.
				if (paymentOrderId != command.PaymentOrderId)
				{
					throw new InvalidOperationException($"Document [{document.Properties["SalesDocument_Number"]}] refers to payment order [{paymentOrderId}]."
						+ $" Expecting [{command.PaymentOrderId}]");
				}

				document.Properties["SalesDocument_Paid"].ManagedValue = false;
				document.Properties["SalesDocument_Remittance_Status_Dimension_ID"].ManagedValue = RemittanceStatusNotPaid.Id;
				document.Properties["SalesDocument_PaymentOrder_ID"].ManagedValue = null;
				document.SaveAndCloseToDBScript(context.DbScript, false);
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(document);
			}
		}
	}
}
