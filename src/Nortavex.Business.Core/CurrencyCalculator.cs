using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Nortavex.Business
{
    /// <summary>
    /// Handles currency calculation functionality
    /// </summary>
    public class CurrencyCalculator : ICurrencyCalculator, IDisposable
    {
        private static volatile int instanceCounter = 0;

        private ICurrencyLoader m_Loader;
        private Currency[] m_Currencies;
        private int m_BaseCurrencyIndex;
        private Dictionary<long, int> m_CurrencyIndexes;
        private Dictionary<long, int> m_CompanyIndexes;
        private Dictionary<CurrencyCompanyKey, List<ExchangeRate>> m_Rates;

        /// <summary>
        /// The time of expiration of the object's data in ticks. Updated atomically.
        /// </summary>
        private long m_ExpiratationTime;

        /// <summary>
        /// The object used to lock the object for reading and writing.
        /// </summary>
        private ReaderWriterLockSlim cacheLock = new ReaderWriterLockSlim();


        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="loader">ICurrencyLoader implementation which will loader all currency data etc.</param>
        public CurrencyCalculator(ICurrencyLoader loader)
            : this(loader, true)
        {

        }

        /// <summary>
        /// Creates a test instance of CurrencyCalculator.
        /// 
        /// In this case multiple instances are allowed, whereas only
        /// one instance is allowed per appdomain with the standard constructor.
        /// </summary>
        /// <param name="loader">ICurrencyLoader implementation which will loader all currency data etc.</param>
        /// <returns>CurrencyCalculator</returns>
        public static CurrencyCalculator CreateTestInstance(ICurrencyLoader loader)
        {
            return new CurrencyCalculator(loader, false);
        }

        private CurrencyCalculator(ICurrencyLoader loader, bool validateInstanceCounter)
        {
            if (validateInstanceCounter)
            {
                instanceCounter++;

                if (instanceCounter > 1)
                {
                    throw new InvalidOperationException("Only one instance of CurrencyCalculator is allowed");
                }
            }

            this.m_Loader = loader;
            this.m_Loader.ExchangeRateModified += new EventHandler<ExchangeRateModifiedEventArgs>(m_Loader_ExchangeRateModified);
            LoadCurrencies();
        }

        /// <summary>
        /// Loads all currency data from the ICurrencyLoader
        /// </summary>
        private void LoadCurrencies()
        {
            this.m_Currencies = this.m_Loader.LoadCurrencies().ToArray();
            m_CurrencyIndexes = new Dictionary<long, int>();
            for (int i = 0; i < m_Currencies.Length; i++)
            {
                m_CurrencyIndexes.Add(m_Currencies[i].Id, i);
            }

            m_CompanyIndexes = new Dictionary<long, int>();
            foreach(var companyCurrency in m_Loader.LoadCompanyCurrencies())
            {
                int index = -1;
                if (m_CurrencyIndexes.TryGetValue(companyCurrency.Value, out index))
                {
                    m_CompanyIndexes.Add(companyCurrency.Key, index);
                }
            }

            var baseCurrencyId = this.m_Loader.GetBaseCurrencyId();
            if (!m_CurrencyIndexes.TryGetValue(baseCurrencyId, out m_BaseCurrencyIndex))
            {
                throw new CurrencyException(string.Format("Cannot find base currency for id {0}", baseCurrencyId));
            }

            this.m_Rates = new Dictionary<CurrencyCompanyKey, List<ExchangeRate>>();
            Interlocked.Exchange(ref m_ExpiratationTime, DateTime.Now.Ticks);
        }

        /// <summary>
        /// Defines is the object's cache completely expired
        /// </summary>
        private bool HasExpired
        {
            get
            {
                return DateTime.Now.Ticks > m_ExpiratationTime;
            }
        }


        /// <summary>
        /// Currency specified by id
        /// </summary>
        /// <param name="id">Id</param>
        /// <returns>The currency</returns>
        public Currency GetCurrency(long id)
        {
            this.cacheLock.EnterReadLock();
            try
            {
                if (!this.m_CurrencyIndexes.ContainsKey(id))
                {
                    throw new CurrencyException(string.Format("Currency with the supplied id {0} is not found", id));
                }

                return this.m_Currencies[this.m_CurrencyIndexes[id]];
            }
            finally
            {
                cacheLock.ExitReadLock();
            }

        }

        /// <summary>
        /// Currency specified by code
        /// </summary>
        /// <param name="code">Code</param>
        /// <returns>The currency</returns>
        public Currency GetCurrency(string code)
        {
            this.cacheLock.EnterReadLock();
            try
            {
                foreach (var currency in this.m_Currencies)
                {
                    if (string.Compare(currency.Code, code, true) == 0)
                    {
                        return currency;
                    }
                }

                throw new CurrencyException(string.Format("Currency with the supplied code {0} is not found", code));
            }
            finally
            {
                cacheLock.ExitReadLock();
            }
        }

        /// <summary>
        /// The Base Currency
        /// </summary>
        public Currency BaseCurrency
        {
            get
            {
                this.cacheLock.EnterReadLock();
                try
                {
                    return this.m_Currencies[this.m_BaseCurrencyIndex];
                }
                finally
                {
                    cacheLock.ExitReadLock();
                }
            }
        }

        /// <summary>
        /// Default Purchasing/Sales currency for specified company
        /// </summary>
        /// <param name="companyId">Id of the company</param>
        /// <returns>Default currency for the company</returns>
        public Currency GetCompanyCurrency(long companyId)
        {
            this.cacheLock.EnterReadLock();
            try
            {
                if (!this.m_CompanyIndexes.ContainsKey(companyId))
                {
                    throw new CurrencyException(string.Format("Company currency for the supplied company id {0} is not found", companyId));
                }

                return this.m_Currencies[this.m_CompanyIndexes[companyId]];
            }
            finally
            {
                this.cacheLock.ExitReadLock();
            }
        }

        /// <summary>
        /// Get's the latest exchange rate for the currency specified relative to the
        /// base currency. If the currency is the base currency then 1 is returned.
        /// If the currency cannot be found then a CurrencyException is thrown.
        /// </summary>
        /// <param name="currencyId">The id of the currency to get the exchange rate for</param>
        /// <param name="companyId">The company for which to retrieve the exchange rate</param>
        /// <param name="date">The date to get the exchange rate for</param>
        /// <returns>The exchange rate</returns>
        public decimal GetExchangeRate(long currencyId, long companyId, DateTime date)
        {
            if (currencyId == 0)
            {
                throw new ArgumentException($"Retrieving exchange rate requires a valid currency. company: {companyId}, date: {date}");
            }
            else if (currencyId == this.BaseCurrency.Id)
            {
                return decimal.One;
            }

            if (companyId == 0)
            {
                throw new ArgumentException($"Retrieving exchange rate requires a valid company. currency: {currencyId}, date: {date}");
            }

            //enter upgradeable read lock, which allows other readers but only one upgradeable
            //holder at any one time, and keeps the option for write access if an entry is missing.
            this.cacheLock.EnterUpgradeableReadLock();
            try
            {
                if (!m_CurrencyIndexes.ContainsKey(currencyId))
                {
                    throw new CurrencyException($"Currency with the given id has not been loaded. currency: {currencyId}");
                }

                if (!m_CompanyIndexes.ContainsKey(companyId))
                {
                    throw new CurrencyException($"Company with the given id has not been loaded. company: {companyId}");
                }

                date = date.Date;

                var key = new CurrencyCompanyKey(currencyId, companyId);

                List<ExchangeRate> entry = null;
                if (m_Rates.TryGetValue(key, out entry))
                {
                    var index = entry.FindIndex(r => r.ValidFrom <= date && r.ValidTo > date);
                    if (index >= 0)
                    {
                        return entry[index].Value;
                    }
                    else
                    {
                        //enter write access to register the new entry in the cache. Additional readers
                        //are disabled while writing is in progress. Once we exit the write lock we
                        //return to the upgradeable read lock.
                        cacheLock.EnterWriteLock();
                        try
                        {
                            //add new entry to cache
                            var exchangeRate = m_Loader.LoadRate(currencyId, companyId, date);
                            entry.Add(exchangeRate);
                            return exchangeRate.Value;
                        }
                        finally
                        {
                            //release write access and return to read & upgradeable lock
                            this.cacheLock.ExitWriteLock();
                        }
                    }
                }
                else
                {
                    //enter write access to register the new entry in the cache. Additional readers
                    //are disabled while writing is in progress. Once we exit the write lock we
                    //return to the upgradeable read lock.
                    cacheLock.EnterWriteLock();
                    try
                    {
                        //register new entry in the cache
                        var exchangeRate = m_Loader.LoadRate(currencyId, companyId, date);
                        entry = new List<ExchangeRate>();
                        entry.Add(exchangeRate);
                        m_Rates.Add(key, entry);
                        return exchangeRate.Value;
                    }
                    finally
                    {
                        //release write access and return to read & upgradeable lock
                        this.cacheLock.ExitWriteLock();
                    }
                }
            }
            finally
            {
                //exit upgradebale read lock access to return table to the state it was before
                //the upgradeable read access was acquired.
                this.cacheLock.ExitUpgradeableReadLock();
            }
        }

        /// <summary>
        /// Gets the latest exchange rate for the currency specified, relative to the Base Currency.
        /// </summary>
        /// <param name="currencyId">Currency Id</param>
        /// <param name="companyId">Company Id</param>
        /// <returns>Exchange rate</returns>
        public decimal GetExchangeRate(long currencyId, long companyId)
        {
            return this.GetExchangeRate(currencyId, companyId, DateTime.Today);
        }


        /// <summary>
        /// Calculates the factor that amounts should be multiplied with to change from one
        /// currency into another. Rates are rounded to 9 decimal places, so the inverse
        /// of a rate will be the approximate value, not an exact value.
        /// </summary>
        /// <param name="fromCurrencyId">The id of the 'from' currency.</param>
        /// <param name="toCurrencyId">The id of the 'to' currency.</param>
        /// <param name="companyId">The company to retrieve the rates for</param>
        /// <param name="date">The exchange rate date</param>
        /// <returns>The cross rate</returns>
        public decimal GetCrossRate(long fromCurrencyId, long toCurrencyId, long companyId, DateTime date)
        {
            decimal fromRate = this.GetExchangeRate(fromCurrencyId, companyId, date);
            decimal toRate = this.GetExchangeRate(toCurrencyId, companyId, date);
            decimal rate = decimal.Round(fromRate / toRate, Currency.ExchangeRateDecimalPlaces);
            return rate;
        }

        /// <summary>
        /// Calculates the factor that amounts should be multiplied with to change from one
        /// currency into another. Rates are rounded to 9 decimal places, so the inverse
        /// of a rate will be the approximate value, not an exact value.
        /// </summary>
        /// <param name="fromCurrencyId">The id of the 'from' currency.</param>
        /// <param name="toCurrencyId">The id of the 'to' currency.</param>
        /// <param name="companyId">The company to retrieve the rates for</param>
        /// <returns>The cross rate</returns>
        public decimal GetCrossRate(long fromCurrencyId, long toCurrencyId, long companyId)
        {
            return this.GetCrossRate(fromCurrencyId, toCurrencyId, companyId, DateTime.Today);
        }


        /// <summary>
        /// Changes the supplied amount to the currency specified.
        /// </summary>
        /// <param name="amount">The amount to change</param>
        /// <param name="fromCurrencyId">The id of the currency to change from</param>
        /// <param name="toCurrencyId">The id of the currency to change into</param>
        /// <param name="companyId">The company to retrieve the rates for</param>
        /// <returns>The changed amount</returns>
        public decimal Change(decimal amount, long fromCurrencyId, long toCurrencyId, long companyId)
        {
            return this.Change(amount, fromCurrencyId, toCurrencyId, companyId, DateTime.Today);
        }

        /// <summary>
        /// Changes the supplied amount to the currency specified.
        /// </summary>
        /// <param name="amount">The amount to change</param>
        /// <param name="fromCurrencyId">The id of the currency to change from</param>
        /// <param name="toCurrencyId">The id of the currency to change into</param>
        /// <param name="companyId">The company to retrieve the rates for</param>
        /// <param name="date">The exchange rate date</param>
        /// <returns>The changed amount</returns>
        public decimal Change(decimal amount, long fromCurrencyId, long toCurrencyId, long companyId, DateTime date)
        {
            if (amount == decimal.Zero)
            {
                return amount;
            }
            else if (fromCurrencyId == toCurrencyId)
            {
                return amount;
            }

            if (fromCurrencyId == 0 || toCurrencyId == 0)
            {
                throw new ArgumentException($"Currency conversion requires valid [from] and [to] currencies. from: {fromCurrencyId}; to: {toCurrencyId}; company: {companyId}; date: {date:d}");
            }

            decimal rate;
            if (toCurrencyId == this.BaseCurrency.Id)
            {
                // Avoids an additional rounding of the exchange rate
                rate = this.GetExchangeRate(fromCurrencyId, companyId, date);
            }
            else
            {
                rate = decimal.Round(this.GetExchangeRate(fromCurrencyId, companyId, date) / this.GetExchangeRate(toCurrencyId, companyId, date), Currency.ExchangeRateDecimalPlaces);
            }

            return ChangeInternal(amount, fromCurrencyId, toCurrencyId, rate);
        }

        /// <summary>
        /// Changes the supplied amount to the currency specified using the supplied rate.
        /// 
        /// Rate must always be supplied in the format:
        /// 1 unit of fromCurrency * rate = value in toCurrency
        /// </summary>
        /// <param name="amount">The amount to change</param>
        /// <param name="fromCurrencyId">The id of the currency to change from</param>
        /// <param name="toCurrencyId">The id of the currency to change into</param>
        /// <param name="rate">The exchange rate to use.</param>
        /// <returns>The changed amount</returns>
        public decimal ChangeUsingRate(decimal amount, long fromCurrencyId, long toCurrencyId, decimal rate)
        {
            if (amount == decimal.Zero)
            {
                return amount;
            }
            else if (fromCurrencyId == toCurrencyId)
            {
                return amount;
            }

            if (fromCurrencyId == 0 || toCurrencyId == 0)
            {
                throw new ArgumentException($"Currency conversion requires valid [from] and [to] currencies. from: {fromCurrencyId}; to: {toCurrencyId}");
            }

            if (rate == decimal.Zero)
            {
                throw new ArgumentOutOfRangeException("Currency conversion with an explicit rate requires a non-zero rate");
            }

            return ChangeInternal(amount, fromCurrencyId, toCurrencyId, rate);
        }

        /// <summary>
        /// Change to the Base Currency
        /// </summary>
        /// <param name="amount">The amount to change</param>
        /// <param name="fromCurrencyId">The id of the currency to change from</param>
        /// <param name="companyId">The company to retrieve the rates for</param>
        /// <returns>The changed amount</returns>
        public decimal ChangeToBaseCurrency(decimal amount, long fromCurrencyId, long companyId)
        {
            return this.Change(amount, fromCurrencyId, this.BaseCurrency.Id, companyId);
        }

        /// <summary>
        /// Change to the Company Currency
        /// </summary>
        /// <param name="amount">The amount to change</param>
        /// <param name="fromCurrencyId">The id of the currency to change from</param>
        /// <param name="companyId">The company to retrieve the rates for</param>
        /// <returns>The changed amount</returns>
        public decimal ChangeToCompanyCurrency(decimal amount, long fromCurrencyId, long companyId)
        {
            return this.Change(amount, fromCurrencyId, this.GetCompanyCurrency(companyId).Id, companyId);
        }


        /// <summary>
        /// Rounds the supplied amount according to the SalesTaxRounding rules
        /// of the currency specified.
        /// </summary>
        /// <param name="amount">The amount to round</param>
        /// <param name="currencyId">The currency to use for rounding</param>
        /// <returns>The rounded amount</returns>
        public RoundedAmount RoundSalesTax(decimal amount, long currencyId)
        {
            var currency = this.GetCurrency(currencyId);
            return RoundAmountInternal(amount, currency.SalesTaxRounding, currencyId);
        }

        /// <summary>
        /// Rounds the supplied amount according to the SalesAmountRounding rules
        /// of the currency specified.
        /// </summary>
        /// <param name="amount">The amount to round</param>
        /// <param name="currencyId">The currency to use for rounding</param>
        /// <returns>The rounded amount</returns>
        public RoundedAmount RoundSalesAmount(decimal amount, long currencyId)
        {
            var currency = this.GetCurrency(currencyId);
            return RoundAmountInternal(amount, currency.SalesAmountRounding, currencyId);
        }

        /// <summary>
        /// Rounds the supplied amount according to the PurchaseTaxRounding rules
        /// of the currency specified.
        /// </summary>
        /// <param name="amount">The amount to round</param>
        /// <param name="currencyId">The currency to use for rounding</param>
        /// <returns>The rounded amount</returns>
        public RoundedAmount RoundPurchaseTax(decimal amount, long currencyId)
        {
            var currency = this.GetCurrency(currencyId);
            return RoundAmountInternal(amount, currency.PurchaseTaxRounding, currencyId);
        }

        /// <summary>
        /// Rounds the supplied amount according to the PurchaseAmountRounding rules
        /// of the currency specified.
        /// </summary>
        /// <param name="amount">The amount to round</param>
        /// <param name="currencyId">The currency to use for rounding</param>
        /// <returns>The rounded amount</returns>
        public RoundedAmount RoundPurchaseAmount(decimal amount, long currencyId)
        {
            var currency = this.GetCurrency(currencyId);
            return RoundAmountInternal(amount, currency.PurchaseAmountRounding, currencyId);
        }

        /// <summary>
        /// Rounds the supplied amount according to the AccountingAmountRounding rules
        /// of the currency specified.
        /// </summary>
        /// <param name="amount">The amount to round</param>
        /// <param name="currencyId">The currency to use for rounding</param>
        /// <returns>The rounded amount</returns>
        public RoundedAmount RoundAccountingAmount(decimal amount, long currencyId)
        {
            return this.GetAccountingAmountRoundingRule(currencyId).Round(amount);
        }

        /// <summary>
        /// Gets the accounting amount rounding rule for the currency
        /// </summary>
        /// <param name="currencyId">Currency id</param>
        /// <returns>IRoundingRule</returns>
        public IRoundingRule GetAccountingAmountRoundingRule(long currencyId)
        {
            return new DecimalPlacesHalfToEvenRoundingRule(currencyId, this.GetCurrency(currencyId).DecimalPlaces);
        }

        /// <summary>
        /// Rounds the supplied exchange rate according to the
        /// symbolic exchange rate decimal places.
        /// </summary>
        /// <param name="rate">The exchange rate to round</param>
        /// <returns>The rounded exchange rate</returns>
        public decimal RoundExchangeRate(decimal rate)
        {
            return decimal.Round(rate, Currency.ExchangeRateDecimalPlaces);
        }

        /// <summary>
        /// Rounds and changes an amount
        /// </summary>
        /// <param name="amount">Amount to be rounded and changed</param>
        /// <param name="fromCurrencyId">Currency to convert from</param>
        /// <param name="toCurrencyId">Currency to convert to</param>
        /// <param name="rate">Conversion rate</param>
        /// <returns>Rounded and changed amount</returns>
        private decimal ChangeInternal(decimal amount, long fromCurrencyId, long toCurrencyId, decimal rate)
        {
            var fromCurrency = this.GetCurrency(fromCurrencyId);
            var toCurrency = this.GetCurrency(toCurrencyId);

            amount *= rate * (toCurrency.Basis / fromCurrency.Basis);

            amount = decimal.Round(amount, toCurrency.DecimalPlaces);

            return amount;
        }

        /// <summary>
        /// Rounds an amount
        /// </summary>
        /// <param name="amount">Amount</param>
        /// <param name="roundToAmount">Rounding amount</param>
        /// <param name="currencyId">Currency</param>
        /// <returns>Rounded amount</returns>
        private RoundedAmount RoundAmountInternal(decimal amount, decimal roundToAmount, long currencyId)
        {
            int minorUnits = (int)Math.Pow(10, Math.Ceiling(Math.Abs(Math.Log10((double)roundToAmount))));
            double roundingAmount = Math.Pow(10, Math.Ceiling(Math.Abs(Math.Log10((double)roundToAmount)))) * (double)roundToAmount;
            int tieDividend = (int)Math.Floor(roundingAmount);
            int tieLimit = (int)Math.Floor(roundingAmount / 2) * Math.Sign(amount);
            decimal firstDifference = decimal.Round(minorUnits * amount) / minorUnits - amount;
            decimal secondDifference = -(((long)Math.Round(minorUnits * amount) + tieLimit) % tieDividend - tieLimit) / (decimal)minorUnits;

            return new RoundedAmount(amount + firstDifference + secondDifference, firstDifference + secondDifference, currencyId);
        }

        void m_Loader_ExchangeRateModified(object sender, ExchangeRateModifiedEventArgs e)
        {
            this.cacheLock.EnterWriteLock();

            try
            {
                if (e.CompanyId != 0 ^ e.CurrencyId != 0)
                {
                    if (e.CompanyId != 0)
                    {
                        CompanyModified(e.CompanyId);
                    }
                    else
                    {
                        CurrencyModified(e.CurrencyId);
                    }
                }
                else
                {
                    if (e.CompanyId != 0)
                    {
                        ExchangeRateModified(e.CurrencyId, e.CompanyId);
                    }
                    else
                    {
                        LoadCurrencies();
                    }
                }
            }
            finally
            {
                cacheLock.ExitWriteLock();
            }
        }

        private void CompanyModified(long companyId)
        {
            this.LoadCurrencies();
        }

        private void CurrencyModified(long currencyId)
        {
            this.LoadCurrencies();
        }

        private void ExchangeRateModified(long currencyId, long companyId)
        {
            CurrencyCompanyKey key = new CurrencyCompanyKey(currencyId, companyId);
            if (m_Rates.ContainsKey(key))
            {
                m_Rates.Remove(key);
            }
        }

        private struct CurrencyCompanyKey : IEquatable<CurrencyCompanyKey>
        {
            private readonly long m_CurrencyId;
            private readonly long m_CompanyId;

            public CurrencyCompanyKey(long currencyId, long companyId)
            {
                this.m_CurrencyId = currencyId;
                this.m_CompanyId = companyId;
            }

            public override int GetHashCode()
            {
                return (unchecked((23 * 37)
                    + this.m_CurrencyId.GetHashCode()) * 37)
                    + this.m_CompanyId.GetHashCode();
            }
            public override bool Equals(object key)
            {
                if (!(key is CurrencyCompanyKey))
                {
                    return false;
                }

                return this.Equals((CurrencyCompanyKey)key);
            }
            public bool Equals(CurrencyCompanyKey key)
            {
                return (this.m_CurrencyId == key.m_CurrencyId && this.m_CompanyId == key.m_CompanyId);
            }
        }

        #region IDisposable Members

        public void Dispose()
        {
            if (this.m_Loader != null)
            {
                this.m_Loader.ExchangeRateModified -= new EventHandler<ExchangeRateModifiedEventArgs>(m_Loader_ExchangeRateModified);
                this.m_Loader = null;
            }
        }

        #endregion

    }
}
