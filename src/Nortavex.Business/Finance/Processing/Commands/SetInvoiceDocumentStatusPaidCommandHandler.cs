/*
 * Marks a purchase invoice in a payment order as complete by setting its status dimension. This
 * happens after the validator check and after confirming that the invoice points to the command's
 * payment order. The save is queued into the DbScript.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Business.Finance.Processing.CommandHandlers;
using static Nortavex.Business.Constants.Purchase.Dimensions;
using static Nortavex.Business.Constants.Purchase.Objects;

namespace Nortavex.Business.Finance.Processing.Commands
{
	public class SetInvoiceDocumentStatusPaidCommandHandler : CommandHandlerBase<SetCreditorInvoiceStatusPaidCommand>
	{
		private readonly PaymentOrderItemDocumentValidator paymentOrderItemDocumentValidator = new PaymentOrderItemDocumentValidator();

		public SetInvoiceDocumentStatusPaidCommandHandler(Portal portal) : base(portal)
		{
		}

		public override void Handle(SetCreditorInvoiceStatusPaidCommand command, ProcessingContext context)
		{
			var document = Portal.OpenItem(command.DocumentId, Invoice.Id, BusinessItem.OpenStyle.OpenForWrite);
			try
			{
				paymentOrderItemDocumentValidator.AssertCreditorDocumentStatusInPaymentOrder(document);

				// The payment order link is left in place; of the invoice's properties, only the
				// status dimension is written below.
				var paymentOrderId = document.Properties["PurchaseDocument_PaymentOrder_ID"].ValueAsInt64;
				if (paymentOrderId != command.PaymentOrderId)
				{
					throw new InvalidOperationException($"Document [{document.Properties["PurchaseDocument_Number"]}] refers to payment order [{paymentOrderId}]."
						+ $" Expecting [{command.PaymentOrderId}]");
				}

				document.Properties["PurchaseDocument_Invoice_Status_Dimension_ID"].ManagedValue = InvoiceStatusComplete.Id;
				document.SaveAndCloseToDBScript(context.DbScript, false);
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(document);
			}
		}
	}
}
