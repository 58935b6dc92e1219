/*
 * Declares loading currencies, the base currency id, a long-to-long map of company currencies, and
 * single or ranged exchange rates. It also declares an event raised when an exchange rate is
 * modified.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business
{
    public interface ICurrencyLoader
    {
        IEnumerable<Currency> LoadCurrencies();        
        long GetBaseCurrencyId();
        IDictionary<long, long> LoadCompanyCurrencies();
        ExchangeRate LoadRate(long currencyId, long companyId, DateTime date);
        IEnumerable<ExchangeRate> LoadRates(long currencyId, long companyId, DateTime from, DateTime to);
        event EventHandler<ExchangeRateModifiedEventArgs> ExchangeRateModified;
    }
}
