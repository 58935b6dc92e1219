/*
 * Presents a payment order item as an IBankTransaction, copying its bank account, amount,
 * currency, rate and payment date at construction.
 */
using OblaTec.BW2Browser;
using System;
using Nortavex.Business.Finance.CashManagement;

namespace Nortavex.Business.Finance.Processing.Structures
{
    public class BankTransaction : IBankTransaction
    {
        public long FinancialStatementItemId { get; private set; }
        public BankAccount BankAccount { get; private set; }

        public decimal Amount { get; private set; }
        public long AccountCurrencyId { get; private set; }
        public long TransactionCurrencyId { get; private set; }
        public decimal ExchangeRate { get; private set; }

        /// <summary>
        /// Fixed at DateTime.MinValue, since the payment order item supplies no value date.
        /// </summary>
        public DateTime ValueDate => DateTime.MinValue;

        public DateTime BookingDate { get; private set; }
        public BankTransactionType TransactionType { get; private set; }

        /// <summary>
        /// Always null, as no separate account-currency amount is derived.
        /// </summary>
        public decimal? AccountCurrencyAmount => null;

        /// <summary>
        /// Both currency ids come from the item's CurrencyId, so account and transaction currency
        /// are always equal here, and every such transaction is a Debit.
        /// </summary>
        public BankTransaction(PaymentOrderItem paymentOrderItem)
        {
            TransactionCurrencyId = paymentOrderItem.CurrencyId;
            BankAccount = paymentOrderItem.BankAccount;
            AccountCurrencyId = paymentOrderItem.CurrencyId;
            Amount = paymentOrderItem.Amount;
            ExchangeRate = paymentOrderItem.CurrencyRate;

            BookingDate = paymentOrderItem.PaymentDate;
            TransactionType = BankTransactionType.Debit;
        }
    }
}
