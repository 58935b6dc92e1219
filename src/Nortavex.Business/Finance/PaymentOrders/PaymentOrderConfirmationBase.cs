/*
 * Confirms or rejects a single payment-order item. A subclass loads the item, and the matching
 * builder (confirm or reject) turns it into command collections. An Executor then runs those
 * commands against the portal. If any command ends with status Fail, the whole call throws a
 * BW2CancelledException whose message joins all failure messages with commas.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Finance.Processing;
using Nortavex.Business.Finance.Processing.Builders;
using Nortavex.Business.Finance.Processing.CommandHandlers;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.PaymentOrders
{
	public abstract class PaymentOrderConfirmationBase
	{
		protected IDataLoader Loader { get; }
		protected Portal Portal { get; }

		protected PaymentOrderConfirmationBase(IDataLoader loader, Portal portal)
		{
			Loader = loader;
			Portal = portal;
		}

		public void ConfirmSuccess(long paymentOrderItemId)
		{
			PaymentOrderItem paymentOrderItemInfo = GetPaymentOrderItemInfo(paymentOrderItemId);

			var commandCollection =
				new PaymentOrderItemConfirmBuilder(Loader, paymentOrderItemInfo)
					.Build();

			ExecuteCommands(commandCollection);
		}

		/// <summary>
		/// Follows the same steps as ConfirmSuccess, but uses the reject builder, which also
		/// receives the failure message.
		/// </summary>
		public void ConfirmFailed(long paymentOrderItemId, string message)
		{
			PaymentOrderItem paymentOrderItemInfo = GetPaymentOrderItemInfo(paymentOrderItemId);

			var commandCollection =
				new PaymentOrderItemRejectBuilder(Loader, paymentOrderItemInfo, message)
					.Build();

			ExecuteCommands(commandCollection);
		}

		private void ExecuteCommands(IEnumerable<CommandCollection> commandCollections)
		{
			var executor = new Executor(Portal, false);
			var results = executor.ExecuteCommands(commandCollections);

			// Only the Fail status raises; results with any other status are ignored.
			var faultCommandresults = results.ToList().Where(x => x.Status == CommandStatus.Fail).ToList();
			if (faultCommandresults.Any())
			{
				throw new OblaTec.BW2Browser.BusinessObjects.BW2CancelledException(string.Join(",", faultCommandresults.Select(x => x.Message)), null);
			}
		}

		/// <summary>
		/// Supplies the item data for the given ID; the concrete classes differ only in whether
		/// they load purchase or sales data.
		/// </summary>
		protected abstract PaymentOrderItem GetPaymentOrderItemInfo(long paymentOrderItemId);
	}
}
