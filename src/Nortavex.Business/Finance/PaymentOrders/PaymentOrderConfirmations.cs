/*
 * Purchase and sales versions of payment-order confirmation. Each one only chooses the loader call
 * that fetches the item, and the confirm and reject flow comes unchanged from the base class.
 */
using OblaTec.BW2Browser;
using Nortavex.Business.Finance.Processing;

namespace Nortavex.Business.Finance.PaymentOrders
{
	public class CreditorPaymentOrderConfirmation : PaymentOrderConfirmationBase, ICreditorPaymentOrderConfirmation
	{
		public CreditorPaymentOrderConfirmation(IDataLoader loader, Portal portal)
			: base(loader, portal)
		{
		}

		protected override Processing.Structures.PaymentOrderItem GetPaymentOrderItemInfo(long paymentOrderItemId)
		{
			return Loader.GetPurchasePaymentOrderItemData(paymentOrderItemId);
		}
	}

	public class DebtorPaymentOrderConfirmation : PaymentOrderConfirmationBase, IDebtorPaymentOrderConfirmation
	{
		public DebtorPaymentOrderConfirmation(IDataLoader loader, Portal portal)
			: base(loader, portal)
		{
		}

		protected override Processing.Structures.PaymentOrderItem GetPaymentOrderItemInfo(long paymentOrderItemId)
		{
			return Loader.GetSalesPaymentOrderItemData(paymentOrderItemId);
		}
	}
}
