using System;

namespace Nortavex.Business
{
    /// <summary>
    /// CurrencyAmount struct
    /// </summary>
    public struct CurrencyAmount
    {
        /// <summary>
        /// Amount
        /// </summary>
        public decimal Amount { get; }

        /// <summary>
        /// Currency id
        /// </summary>
        public long CurrencyId { get; }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="amount">Amount</param>
        /// <param name="currencyId">Currency ID</param>
        public CurrencyAmount(decimal amount, long currencyId)
        {
            if (currencyId == 0)
            {
                throw new System.ArgumentException("currencyId");
            }

            this.Amount = amount;
            this.CurrencyId = currencyId;
        }
    }
}
