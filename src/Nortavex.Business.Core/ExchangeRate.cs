using System;

namespace Nortavex.Business
{
    /// <summary>
    /// Represents an exchange rate valid for a period
    /// </summary>
    public struct ExchangeRate
    {
        /// <summary>
        /// The date the exchange rate is valid from
        /// </summary>
        public DateTime ValidFrom;

        /// <summary>
        /// The date the exchange rate is valid to
        /// </summary>
        public DateTime ValidTo;

        /// <summary>
        /// The exchange rate value relative to the base currency
        /// </summary>
        public decimal Value;

        /// <summary>
        /// Constructor
        /// </summary>
        public ExchangeRate(DateTime validFrom, DateTime validTo, decimal value)
        {
            this.ValidFrom = validFrom;
            this.ValidTo = validTo;
            this.Value = value;
        }
    }
}
