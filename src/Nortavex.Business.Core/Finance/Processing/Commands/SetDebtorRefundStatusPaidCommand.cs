/*
 * Command marking a debtor refund as paid for a payment order, with an input currency rate.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class SetDebtorRefundStatusPaidCommand : ICommand
    {
        public long PaymentOrderId { get; }
        public long DocumentId { get; }
        public decimal InputCurrencyRate { get; }

        public SetDebtorRefundStatusPaidCommand(long documentId, long paymentOrderId, decimal currencyRate)
        {
            DocumentId = documentId;
            PaymentOrderId = paymentOrderId;

            // The rate is assigned only when it is non-zero; otherwise the property keeps the
            // decimal default of zero.
            if (currencyRate != decimal.Zero)
            {
                InputCurrencyRate = currencyRate;
            }
        }
    }
}
