/*
 * Reverts a purchase invoice from a payment order to unpaid. First the validator checks the
 * document, and its payment order id must match the command's. The handler then clears the paid
 * flag, sets the not-paid status dimension, detaches the payment order, zeroes both cash discount
 * amounts, clears the cash discount account, and queues the save into the DbScript.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Business.Finance.Processing.CommandHandlers;
using static Nortavex.Business.Constants.Purchase.Objects;
using static Nortavex.Business.Constants.Purchase.Dimensions;

namespace Nortavex.Business.Finance.Processing.Commands
{
	public class SetCreditorInvoiceStatusNotPaidCommandHandler : CommandHandlerBase<SetCreditorInvoiceStatusNotPaidCommand>
	{
		/// <summary>
		/// The validator is created with the handler and reused for every call.
		/// </summary>
		private readonly PaymentOrderItemDocumentValidator paymentOrderItemDocumentValidator = new PaymentOrderItemDocumentValidator();

		public SetCreditorInvoiceStatusNotPaidCommandHandler(Portal portal) : base(portal)
		{
		}
		public override void Handle(SetCreditorInvoiceStatusNotPaidCommand command, ProcessingContext context)
		{
			var document = Portal.OpenItem(command.DocumentId, Invoice.Id, BusinessItem.OpenStyle.OpenForWrite);
			try
			{
				paymentOrderItemDocumentValidator.AssertCreditorDocumentStatusInPaymentOrder(document);

				var paymentOrderId = document.Properties["PurchaseDocument_PaymentOrder_ID"].ValueAsInt64;
				// Example: an invoice linked to order 42 under a command for order 17 throws with
				// the invoice number and both ids, and no property is changed.
				if (paymentOrderId != command.PaymentOrderId)
				{
					throw new InvalidOperationException($"Document [{document.Properties["PurchaseDocument_Number"]}] refers to payment order [{paymentOrderId}]."
						+ $" Expecting [{command.PaymentOrderId}]");
				}

				document.Properties["PurchaseDocument_Paid"].ManagedValue = false;
				document.Properties["PurchaseDocument_Invoice_Status_Dimension_ID"].ManagedValue = InvoiceStatusNotPaid.Id;
				document.Properties["PurchaseDocument_PaymentOrder_ID"].ManagedValue = null;
				document.Properties["PurchaseDocument_CashDiscount"].ManagedValue = 0;
				document.Properties["PurchaseDocument_CashDiscountBC"].ManagedValue = 0;
				document.Properties["PurchaseDocument_CashDiscount_FinancialAccount_ID"].ManagedValue = null;
				document.SaveAndCloseToDBScript(context.DbScript, false);
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(document);
			}
		}
	}
}
