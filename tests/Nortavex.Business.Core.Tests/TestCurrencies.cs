/*
 * Supplies CurrencyCalculatorTests with in-memory currency data in place of a loaded source: three
 * currencies, one company mapped to CHF, and a rate per currency that is valid for one day.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business.Core.Tests
{
    /// <summary>
    /// Currency data for the tests: CHF is the base currency (id 1), EUR (2) and USD (3) have
    /// fixed rates to it for company 10.
    /// </summary>
    internal class TestCurrencies : ICurrencyLoader
    {
        public const long Chf = 1, Eur = 2, Usd = 3, Company = 10;

        /// <summary>
        /// CHF has no entry, so LoadRate for the base currency would throw KeyNotFoundException.
        /// </summary>
        private readonly Dictionary<long, decimal> rates = new Dictionary<long, decimal> { { Eur, 0.95m }, { Usd, 0.9m } };

        /// <summary>
        /// The accessors store no handler, so the event is never raised.
        /// </summary>
        public event EventHandler<ExchangeRateModifiedEventArgs> ExchangeRateModified { add { } remove { } }

        public IEnumerable<Currency> LoadCurrencies()
        {
            // CHF differs from the other two currencies only in its 0.05 values.
            yield return new Currency(Chf, "CHF", 1m, 2, 0.01m, 0.05m, 0.01m, 0.05m);
            yield return new Currency(Eur, "EUR", 1m, 2, 0.01m, 0.01m, 0.01m, 0.01m);
            yield return new Currency(Usd, "USD", 1m, 2, 0.01m, 0.01m, 0.01m, 0.01m);
        }

        public long GetBaseCurrencyId() => Chf;

        public IDictionary<long, long> LoadCompanyCurrencies() => new Dictionary<long, long> { { Company, Chf } };

        public ExchangeRate LoadRate(long currencyId, long companyId, DateTime date)
        {
            // The same rate is given for any company and date, valid from that date's midnight to
            // the next.
            return new ExchangeRate(date.Date, date.Date.AddDays(1), rates[currencyId]);
        }

        public IEnumerable<ExchangeRate> LoadRates(long currencyId, long companyId, DateTime from, DateTime to)
        {
            // Only the rate for `from` is returned, whatever `to` is.
            yield return LoadRate(currencyId, companyId, from);
        }
    }
}
