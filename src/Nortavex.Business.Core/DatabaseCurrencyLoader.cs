/*
 * Loads currency master data, company base currencies and exchange rates from the database through
 * a Portal, and turns the application's item create, update and delete notifications into
 * ExchangeRateModified events. The constructor subscribes to three application events on the
 * portal and Dispose removes them, so the portal is shared state between the query methods and the
 * event handlers. LoadRate builds one SQL query that returns the rate in force on a date together
 * with the start of the next rate. Only one instance may be constructed per process.
 */
using OblaTec.BW2Browser;
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Text;

namespace Nortavex.Business
{
    public class DatabaseCurrencyLoader : ICurrencyLoader, IDisposable
    {
        /// <summary>
        /// These business-object GUIDs are resolved to item ids to filter the currency and company
        /// queries, and they are compared with the GUID of changed items to decide which event to
        /// raise.
        /// </summary>
        private const string CurrencyBOGuid = "f868ae80-3f70-408a-84ed-080733bd1af5";
        private const string CompanyBOGuid = "73282322-ad0b-4ad0-a08c-4af49deee133";
        private const string CurrencyRateBOGuid = "c881eeaa-3896-4f3f-b168-06ee3a29a74f";

        Portal m_Portal;
        /// <summary>
        /// Counts constructions across the whole process and is shared by every instance, because
        /// it is static.
        /// </summary>
        static volatile int instanceCounter;

        public DatabaseCurrencyLoader(Portal p)
        {
            // The counter is incremented before the check, so the first construction passes with a
            // value of 1 and every later construction throws.
            instanceCounter++;

            if (instanceCounter > 1)
            {
                throw new InvalidOperationException("Only one instance of CurrencyCalculator is allowed");
            }

            m_Portal = p;

            // The handlers stay attached until Dispose detaches them, so a live loader raises
            // ExchangeRateModified for every matching item change in the application.
            m_Portal.Application.ItemCreated += Application_ItemCreated;
            m_Portal.Application.ItemDelete += Application_ItemDelete;
            m_Portal.Application.ItemUpdated += Application_ItemUpdated;
        }

        public IEnumerable<Currency> LoadCurrencies()
        {
            List<Currency> currencies = new List<Currency>();

            // Restricts the rows to the currency business object, whose id is looked up from its
            // GUID. Each row becomes one Currency, with columns converted to long, short and
            // decimal in the order the Currency constructor takes them.
            var result = m_Portal.GetTableNoCacheUpdate(@"SELECT Currency_ID, Currency_Code, Currency_ExchangeBasis, Currency_Rounding
, Currency_PurchaseMod, Currency_SalesMod, Currency_PurchaseTaxMod, Currency_SalesTaxMod FROM terpCurrencies WHERE Currency_BOID = " + m_Portal.GetItemIDbyGUID(CurrencyBOGuid));
            for (int i = 0; i < result.RowCount; i++)
            {
                long id = Convert.ToInt64(result.GetValue(i, "Currency_ID"));
                string code = Convert.ToString(result.GetValue(i, "Currency_Code"));
                short rounding = Convert.ToInt16(result.GetValue(i, "Currency_Rounding"));
                decimal exchBasis = Convert.ToDecimal(result.GetValue(i, "Currency_ExchangeBasis"));
                decimal purChMod = Convert.ToDecimal(result.GetValue(i, "Currency_PurchaseMod"));
                decimal salesMod = Convert.ToDecimal(result.GetValue(i, "Currency_SalesMod"));
                decimal purChTaxMod = Convert.ToDecimal(result.GetValue(i, "Currency_PurchaseTaxMod"));
                decimal salesTaxMod = Convert.ToDecimal(result.GetValue(i, "Currency_SalesTaxMod"));
                currencies.Add(new Currency(id, code, exchBasis, rounding, purChMod, salesMod, purChTaxMod, salesTaxMod));
            }
            return currencies;
        }

        public long GetBaseCurrencyId()
        {
            // The registry entry holds a GUID, and that GUID is resolved to the item id of the
            // base currency.
            var baseCurrencyId = m_Portal.GetItemIDbyGUID(m_Portal.get_RegistryEntry("4728a913-5fc4-4de4-809e-891e87dceb92"));
            // An id of 0 means the lookup found no item, for example because the registry entry is
            // missing. The exception is thrown without a message.
            if (baseCurrencyId == 0)
            {
                throw new CurrencyException();
            }

            return baseCurrencyId;
        }

        public IDictionary<long, long> LoadCompanyCurrencies()
        {
            IDictionary<long, long> companyCurrencies = new Dictionary<long, long>();

            var result = m_Portal.GetTableNoCacheUpdate(@"SELECT Company_ID, Company_Base_Currency_ID FROM terpCompanies WHERE Company_BOID = " + m_Portal.GetItemIDbyGUID(CompanyBOGuid));
            for (int i = 0; i < result.RowCount; i++)
            {
                long id = Convert.ToInt64(result.GetValue(i, "Company_ID"));
                long currencyId = Convert.ToInt64(result.GetValue(i, "Company_Base_Currency_ID"));
                // Dictionary.Add throws ArgumentException if the query returns the same Company_ID
                // twice.
                companyCurrencies.Add(id, currencyId);
            }
            return companyCurrencies;
        }


        /// <summary>
        /// Returns the rate in force on the given date for the currency and company. ValidFrom is
        /// the start of that rate, ValidTo is the start of the next later rate (or
        /// DateTime.MaxValue if none), and Value is the rate itself.
        /// </summary>
        public ExchangeRate LoadRate(long currencyId, long companyId, DateTime date)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(";WITH tOrderedRates AS (").AppendLine();
            sb.Append("SELECT CurrencyExchangeRate_ExchangeRate, CurrencyExchangeRate_ValidFrom").AppendLine();
            // Only the day of the date is used, taken at midnight. A rate that starts exactly at
            // that midnight counts as current; a rate that starts later on the same day counts as
            // future.
            sb.Append(", CASE WHEN CurrencyExchangeRate_ValidFrom > { ts '").Append(date.ToString("yyyy-MM-dd")).Append(" 00:00:00' }");
            sb.Append(" THEN 1 ELSE 0 END AS IsFutureRate,").AppendLine();
            // Numbers all rates for the pair by ascending ValidFrom, so the row numbers give the
            // chronological order used in the next step.
            sb.Append("ROW_NUMBER() OVER (ORDER BY CurrencyExchangeRate_ValidFrom ASC) AS rn").AppendLine();
            sb.Append("FROM terpCurrenciesExchangeRates").AppendLine();
            sb.Append("WHERE CurrencyExchangeRate_Company_ID = ").Append(companyId);
            sb.Append(" AND CurrencyExchangeRate_Currency_ID = ").Append(currencyId).Append(")").AppendLine();
            sb.Append(", tRowRumbers AS (").AppendLine();
            // Grouping by the future flag keeps at most two row numbers: the highest among rates
            // already started (the latest current rate) and the lowest among future ones (the next
            // rate). For example, with rates starting on days 1, 60 and 150 and a date of day 100,
            // rn 2 (day 60) and rn 3 (day 150) are kept.
            sb.Append("SELECT CASE WHEN IsFutureRate = 0 THEN MAX(rn) ELSE MIN(rn) END AS rn ").AppendLine();
            sb.Append("FROM tOrderedRates").AppendLine();
            sb.Append("GROUP BY IsFutureRate").AppendLine();
            sb.Append(")").AppendLine();
            sb.Append("SELECT CurrencyExchangeRate_ExchangeRate, CurrencyExchangeRate_ValidFrom").AppendLine();
            sb.Append(",IsFutureRate FROM tOrderedRates JOIN tRowRumbers ON tOrderedRates.rn = tRowRumbers.rn");

            var result = m_Portal.GetTableNoCacheUpdate(sb.ToString());
            // The defaults leave the range open on both ends, and Value stays zero unless a
            // current rate row is found.
            ExchangeRate rate = new ExchangeRate(DateTime.MinValue, DateTime.MaxValue, decimal.Zero);
            for (int i = 0; i < result.RowCount; i++)
            {
                decimal exchangeRate = Convert.ToDecimal(result.GetValue(i, "CurrencyExchangeRate_ExchangeRate"));
                DateTime validFrom = Convert.ToDateTime(result.GetValue(i, "CurrencyExchangeRate_ValidFrom"));

                bool isFutureRate = Convert.ToBoolean(result.GetValue(i, "IsFutureRate"));
                // A current row supplies the start date and the value. A future row only closes
                // the range at the start of the next rate.
                if (!isFutureRate)
                {
                    rate.ValidFrom = validFrom;
                    rate.Value = exchangeRate;
                }
                else
                {
                    rate.ValidTo = validFrom;
                }
            }

            // A zero value results when no rate has started yet (even if a future rate exists),
            // when no rates exist at all, or when the stored rate is zero.
            if (rate.Value == decimal.Zero)
            {
                // The message is a translated caption, formatted with the currency's short text,
                // the company's medium text and the requested date as arguments 0 to 2.
                throw new CurrencyException(
                    string.Format(m_Portal.Translation.GetFieldCurrentCaption("NoExchangeRateForCompanyOnDate"),
                                    m_Portal.Cache.GetItemTextShort(currencyId),
                                    m_Portal.Cache.GetItemTextMedium(companyId),
                                    date));
            }
            return rate;

        }

        public IEnumerable<ExchangeRate> LoadRates(long currencyId, long companyId, DateTime from, DateTime to)
        {
            throw new NotSupportedException();
        }

        public event EventHandler<ExchangeRateModifiedEventArgs> ExchangeRateModified;

        private void OnExchangeRateModified(ExchangeRateModifiedEventArgs e)
        {
            // Copying the delegate to a local variable means the null check and the call use the
            // same handler list, even if a subscriber is removed in between.
            var handler = ExchangeRateModified;
            handler?.Invoke(this, e);
        }

        /// <summary>
        /// On update, a currency change carries its currency id and a rate change carries no ids
        /// (both 0). A company update raises no event, unlike create and delete.
        /// </summary>
        private void Application_ItemUpdated(long ItemID, OblaTec.BW2Browser.Infos.BusinessObjectInfo boi)
        {
            if (boi.GUID == CurrencyBOGuid)
            {
                ExchangeRateModifiedEventArgs args = new ExchangeRateModifiedEventArgs(ItemID, 0);
                OnExchangeRateModified(args);
            }
            else if (boi.GUID == CurrencyRateBOGuid)
            {
                ExchangeRateModifiedEventArgs args = new ExchangeRateModifiedEventArgs(0, 0);
                OnExchangeRateModified(args);
            }
        }

        private void Application_ItemDelete(long ItemID, OblaTec.BW2Browser.Infos.BusinessObjectInfo boi)
        {
            if (boi.GUID == CurrencyBOGuid)
            {
                ExchangeRateModifiedEventArgs args = new ExchangeRateModifiedEventArgs(ItemID, 0);
                OnExchangeRateModified(args);
            }
            else if (boi.GUID == CompanyBOGuid)
            {
                ExchangeRateModifiedEventArgs args = new ExchangeRateModifiedEventArgs(0, ItemID);
                OnExchangeRateModified(args);
            }
            else if (boi.GUID == CurrencyRateBOGuid)
            {
                ExchangeRateModifiedEventArgs args = new ExchangeRateModifiedEventArgs(0, 0);
                OnExchangeRateModified(args);
            }
        }

        private void Application_ItemCreated(long ItemID, OblaTec.BW2Browser.Infos.BusinessObjectInfo boi)
        {
            if (boi.GUID == CurrencyBOGuid)
            {
                ExchangeRateModifiedEventArgs args = new ExchangeRateModifiedEventArgs(ItemID, 0);
                OnExchangeRateModified(args);
            }
            else if (boi.GUID == CompanyBOGuid)
            {
                ExchangeRateModifiedEventArgs args = new ExchangeRateModifiedEventArgs(0, ItemID);
                OnExchangeRateModified(args);
            }
            else if (boi.GUID == CurrencyRateBOGuid)
            {
                ExchangeRateModifiedEventArgs args = new ExchangeRateModifiedEventArgs(0, 0);
                OnExchangeRateModified(args);
            }
        }

        /// <summary>
        /// Detaches the three handlers and clears the portal, so a second call does nothing. The
        /// query methods need the portal and cannot be used afterwards. The instance counter is not
        /// changed here.
        /// </summary>
        public void Dispose()
        {
            if (m_Portal != null)
            {
                m_Portal.Application.ItemCreated -= Application_ItemCreated;
                m_Portal.Application.ItemDelete -= Application_ItemDelete;
                m_Portal.Application.ItemUpdated -= Application_ItemUpdated;
                m_Portal = null;
            }
        }
    }
}
