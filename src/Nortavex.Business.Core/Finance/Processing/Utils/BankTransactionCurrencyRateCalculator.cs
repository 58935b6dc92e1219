/*
 * Derives the exchange rates a document needs from a bank transaction, using the company's
 * currency and the processing date. GetCurrencyRate converts the transaction currency into the
 * company currency. GetBankAccountCurrencyRate converts the transaction amount into the bank
 * account's currency amount.
 */
using System;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Utils
{
    public class BankTransactionCurrencyRateCalculator
    {
        /// <summary>
        /// Cases are checked in order. The company currency gives 1.0. The bank account currency
        /// gives the calculator's rate on the processing date. Otherwise the transaction's own rate
        /// is required. It is used directly when the account is in company currency; else it is
        /// multiplied by the cross rate. Example: an ExchangeRate of 1.1 and a cross rate of 0.9
        /// give 0.99.
        /// </summary>
        public decimal GetCurrencyRate(IBankTransaction bankTransaction, ICurrencyCalculator currencyCalculator)
        {
            long companyCurrencyId = currencyCalculator.GetCompanyCurrency(bankTransaction.BankAccount.CompanyId).Id;
            var transactionDateTime = BankTransactionDateHelper.GetDateForProcessing(bankTransaction);
            if (bankTransaction.TransactionCurrencyId == companyCurrencyId)
            {
                return 1.0m;
            }

            if (bankTransaction.TransactionCurrencyId == bankTransaction.BankAccount.CurrencyId)
            {
                return currencyCalculator.GetExchangeRate(bankTransaction.TransactionCurrencyId, bankTransaction.BankAccount.CompanyId, transactionDateTime);
            }
            // A zero transaction rate can only be used if an earlier case already returned, so
            // here it throws ArgumentException.
            if(bankTransaction.ExchangeRate == 0)
            {
                throw new ArgumentException("Bank transaction currency rate is not defined");
            }
            if(bankTransaction.BankAccount.CurrencyId == companyCurrencyId)
            {
                return bankTransaction.ExchangeRate;
            }
            else
            {
                // The product is rounded to Currency.ExchangeRateDecimalPlaces.
                return Math.Round(currencyCalculator.GetCrossRate(bankTransaction.BankAccount.CurrencyId, companyCurrencyId, bankTransaction.BankAccount.CompanyId, transactionDateTime) * bankTransaction.ExchangeRate, Currency.ExchangeRateDecimalPlaces);
            }
        }

        /// <summary>
        /// Returns 0 when the account amount is missing or the amount is zero, which also avoids
        /// dividing by zero. Otherwise it divides the account amount by the amount: 220 over 200
        /// gives 1.1, rounded by the calculator.
        /// </summary>
        public decimal GetBankAccountCurrencyRate(IBankTransaction bankTransaction, ICurrencyCalculator currencyCalculator)
        {
            if(!bankTransaction.AccountCurrencyAmount.HasValue || bankTransaction.Amount == 0)
            {
                return 0;
            }

            return currencyCalculator.RoundExchangeRate(bankTransaction.AccountCurrencyAmount.Value / bankTransaction.Amount);
        }
    }
}
