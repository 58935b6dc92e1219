using System;

namespace Nortavex.Business
{
    /// <summary>
    /// IRoundingRule implementation for rounding amounts to a
    /// certain number of decimal places, using ToEven rounding.
    /// 
    /// (ToEven means that half-like values will be rounded towards
    ///  their nearest even value. For instance:
    ///  0.005 => 0.00
    ///  0.015 => 0.02)
    /// </summary>
    public class DecimalPlacesHalfToEvenRoundingRule : IRoundingRule
    {
        /// <summary>
        /// Currency id
        /// </summary>
        public long CurrencyId { get; }

        /// <summary>
        /// Number of decimal places
        /// </summary>
        public short DecimalPlaces { get; }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="currencyId">Currency ID</param>
        /// <param name="decimalPlaces">Number of decimal places</param>
        public DecimalPlacesHalfToEvenRoundingRule(long currencyId, short decimalPlaces)
        {
            this.CurrencyId = currencyId;
            this.DecimalPlaces = decimalPlaces;
        }

        /// <summary>
        /// Applies the rounding rule to the supplied amount
        /// </summary>
        /// <param name="amount">Amount</param>
        /// <returns>Rounded amount</returns>
        public RoundedAmount Round(decimal amount)
        {
            decimal roundedAmount = Math.Round(amount, this.DecimalPlaces);

            return new RoundedAmount(roundedAmount, roundedAmount - amount, CurrencyId);
        }
    }
}
