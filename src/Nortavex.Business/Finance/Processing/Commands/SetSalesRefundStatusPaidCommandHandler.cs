/*
 * Marks a sales refund in a payment order as paid. After the validator check and a payment order
 * id match, it sets the remittance status to complete, records the input exchange rate when one is
 * given, and queues the save into the DbScript.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static Nortavex.Business.Constants.Sales.Dimensions;
using Nortavex.Business.Finance.Processing.CommandHandlers;
using static Nortavex.Business.Constants.Sales.Objects;

namespace Nortavex.Business.Finance.Processing.Commands
{
	public class SetSalesRefundStatusPaidCommandHandler : CommandHandlerBase<SetDebtorRefundStatusPaidCommand>
	{
		private readonly PaymentOrderItemDocumentValidator paymentOrderItemDocumentValidator = new PaymentOrderItemDocumentValidator();

		public SetSalesRefundStatusPaidCommandHandler(Portal portal) : base(portal)
		{
		}
		public override void Handle(SetDebtorRefundStatusPaidCommand command, ProcessingContext context)
		{
			var document = Portal.OpenItem(command.DocumentId, Refund.Id, BusinessItem.OpenStyle.OpenForWrite);
			try
			{
				paymentOrderItemDocumentValidator.AssertDebtorDocumentStatusInPaymentOrder(document);

				var paymentOrderId = document.Properties["SalesDocument_PaymentOrder_ID"].ValueAsInt64;
				// Mismatched payment order ids, for example 42 on the refund against 17 in the
				// command, throw before any change is made.
				if (paymentOrderId != command.PaymentOrderId)
				{
					throw new InvalidOperationException($"Document [{document.Properties["SalesDocument_Number"]}] refers to payment order [{paymentOrderId}]."
						+ $" Expecting [{command.PaymentOrderId}]");
				}

				document.Properties["SalesDocument_Remittance_Status_Dimension_ID"].ManagedValue = RemittanceStatusComplete.Id;

				// A default rate means none was supplied, so the stored rate is kept.
				if (command.InputCurrencyRate != default)
					document.Properties["SalesDocument_Input_CurrencyRate"].ManagedValue = command.InputCurrencyRate;

				document.SaveAndCloseToDBScript(context.DbScript, false);
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(document);
			}
		}
	}
}
