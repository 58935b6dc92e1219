/*
 * Command marking a creditor payment draft as paid, with the bank account currency and an optional
 * rate from transaction to bank-account currency.
 */
using System;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public class SetCreditorPaymentDraftStatusPaidCommand : ICommand
    {
        public long PaymentOrderId { get; }
        public long DocumentId { get; }
        public long BankAccountCurrencyId { get; }
        public decimal? TransactionToBankAccountCurrencyRate { get; }
        public DateTime PaymentDate { get; }

        public SetCreditorPaymentDraftStatusPaidCommand(long documentId, long paymentOrderId, long bankAccountCurrencyId, decimal currencyRate, DateTime paymentDate)
        {
            DocumentId = documentId;
            PaymentOrderId = paymentOrderId;
            BankAccountCurrencyId = bankAccountCurrencyId;
            // A zero rate means there is no rate, so the property stays null; a rate of 1.25 would
            // be stored as 1.25.
            if (currencyRate != decimal.Zero)
            {
                TransactionToBankAccountCurrencyRate = currencyRate;
            }
            PaymentDate = paymentDate;
        }
    }
}
