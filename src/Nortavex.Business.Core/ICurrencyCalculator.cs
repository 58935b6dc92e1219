using System;

namespace Nortavex.Business
{
    /// <summary>
    /// Provides functionality to convert between currencies
    /// </summary>
    public interface ICurrencyCalculator
    {
        /// <summary>
        /// Gets a <see cref="Currency"/> by its id 
        /// </summary>
        Currency GetCurrency(long id);

        /// <summary>
        /// Gets a <see cref="Currency"/> by code
        /// </summary>
        Currency GetCurrency(string code);

        /// <summary>
        /// Gets the base currency.
        /// </summary>
        Currency BaseCurrency { get; }
    
        /// <summary>
        /// Gets company currency
        /// </summary>
        Currency GetCompanyCurrency(long companyId);

        /// <summary>
        /// Gets the exchange rate from the base currency to the specified currency for a date
        /// </summary>
        decimal GetExchangeRate(long currencyId, long companyId, DateTime date);
    
        /// <summary>
        /// Gets the exchange rate from the base currency to the specified currency for a date
        /// </summary>
        decimal GetExchangeRate(long currencyId, long companyId);

        /// <summary>
        /// Gets the exchange rate form fromCurrency to toCurrency
        /// </summary>
        decimal GetCrossRate(long fromCurrencyId, long toCurrencyId, long companyId, DateTime date);

        /// <summary>
        /// Gets the exchange rate form fromCurrency to toCurrency
        /// </summary>
        decimal GetCrossRate(long fromCurrencyId, long toCurrencyId, long companyId);
    
        /// <summary>
        /// Converts the given amount between currencies
        /// </summary>
        decimal Change(decimal amount, long fromCurrencyId, long toCurrencyId, long companyId, DateTime date);
    
        /// <summary>
        /// Converts the given amount between currencies
        /// </summary>
        decimal Change(decimal amount, long fromCurrencyId, long toCurrencyId, long companyId);
    
        /// <summary>
        /// Converts the given amount between currencies using the given rate
        /// </summary>
        decimal ChangeUsingRate(decimal amount, long fromCurrencyId, long toCurrencyId, decimal rate);

        /// <summary>
        /// Converts <paramref name="amount"/> from the specified <paramref name="fromCurrencyId"/> to 
        /// the base currency using the exchange rate for the specified company
        /// </summary>
        decimal ChangeToBaseCurrency(decimal amount, long fromCurrencyId, long companyId);

        /// <summary>
        /// Converts <paramref name="amount"/> from the specified <paramref name="fromCurrencyId"/> to 
        /// the company's currency using the exchange rate for the specified company
        /// </summary>
        decimal ChangeToCompanyCurrency(decimal amount, long fromCurrencyId, long companyId);

        /// <summary>
        /// Each rounding method returns a RoundedAmount rather than a bare decimal, so callers can
        /// keep the rounded result and any difference together.
        /// </summary>
        RoundedAmount RoundAccountingAmount(decimal amount, long currencyId);
        /// <summary>
        /// Sales and purchase amounts and taxes each have their own method, so one currency can
        /// round them differently.
        /// </summary>
        RoundedAmount RoundSalesAmount(decimal amount, long currencyId);
        RoundedAmount RoundSalesTax(decimal amount, long currencyId);
        RoundedAmount RoundPurchaseAmount(decimal amount, long currencyId);
        RoundedAmount RoundPurchaseTax(decimal amount, long currencyId);
        /// <summary>
        /// Exposes the accounting rule itself so a caller can apply it to many amounts without
        /// looking it up for each one.
        /// </summary>
        IRoundingRule GetAccountingAmountRoundingRule(long currencyId);
        /// <summary>
        /// Rounds the exchange rate
        /// </summary>
        decimal RoundExchangeRate(decimal rate);
    }
}
