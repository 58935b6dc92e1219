/*
 * Read-only view of one bank transaction: amount, currencies, exchange rate, value and booking
 * dates, type, bank account and statement item id.
 */
using System;
using Nortavex.Business.Finance.CashManagement;

namespace Nortavex.Business.Finance.Processing.Structures
{
    public interface IBankTransaction
    {
        long FinancialStatementItemId { get; }
        BankAccount BankAccount { get; }
        decimal Amount { get; }
        long AccountCurrencyId { get; }
        long TransactionCurrencyId { get; }
        decimal ExchangeRate { get; }
        DateTime ValueDate { get; }
        DateTime BookingDate { get; }
        BankTransactionType TransactionType { get; }
        /// <summary>
        /// Nullable, unlike Amount, so callers must handle an absent account currency amount.
        /// </summary>
        decimal? AccountCurrencyAmount { get; }
    }
}
