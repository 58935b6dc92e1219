/*
 * Carries the currency id and the company id whose exchange data changed. The raising code sets
 * either id, or both, to 0 when the change is not tied to one.
 */
using System;

namespace Nortavex.Business
{
    public class ExchangeRateModifiedEventArgs : EventArgs
    {
        private readonly long m_CurrencyId;
        private readonly long m_CompanyId;
        
        public ExchangeRateModifiedEventArgs(long currencyId, long companyId)
        {
            m_CurrencyId = currencyId;
            m_CompanyId = companyId;
        }

        public long CurrencyId { get { return m_CurrencyId; } }

        public long CompanyId { get { return m_CompanyId; } }
    }
}
