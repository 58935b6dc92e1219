using System;

namespace Nortavex.Business
{
    /// <summary>
    /// CurrencyRounding rule for domestic rounding.
    /// E.G. "round to 0.05".
    /// </summary>
    public class CurrencyRoundingRule : IRoundingRule
    {
        /// <summary>
        /// Currency id
        /// </summary>
        public long CurrencyId { get; }

        /// <summary>
        /// Rounding amount
        /// </summary>
        public decimal RoundToAmount { get; }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="currencyId">Currency ID</param>
        /// <param name="roundToAmount">Round to amount</param>
        public CurrencyRoundingRule(long currencyId, decimal roundToAmount)
        {
            this.CurrencyId = currencyId;
            this.RoundToAmount = roundToAmount;
        }

        /// <summary>
        /// Applies the rounding rule to the supplied amount
        /// </summary>
        /// <param name="amount">Amount</param>
        /// <returns>Rounded amount</returns>
        public RoundedAmount Round(decimal amount)
        {
            return RoundAmountInternal(amount, RoundToAmount, CurrencyId);
        }

        /// <summary>
        /// Implementation of rounding rule
        /// </summary>
        /// <param name="amount">Amount</param>
        /// <param name="roundToAmount">Round to amount</param>
        /// <param name="currencyId">Currency id</param>
        /// <returns>Rounded amount</returns>
        protected static RoundedAmount RoundAmountInternal(decimal amount, decimal roundToAmount, long currencyId)
        {
            int minorUnits = (int)Math.Pow(10, Math.Ceiling(Math.Abs(Math.Log10((double)roundToAmount))));
            double roundingAmount = Math.Pow(10, Math.Ceiling(Math.Abs(Math.Log10((double)roundToAmount)))) * (double)roundToAmount;
            int tieDividend = (int)Math.Floor(roundingAmount);
            int tieLimit = (int)Math.Floor(roundingAmount / 2) * Math.Sign(amount);
            decimal firstDifference = decimal.Round(minorUnits * amount) / minorUnits - amount;
            decimal secondDifference = -(((long)Math.Round(minorUnits * amount) + tieLimit) % tieDividend - tieLimit) / (decimal)minorUnits;

            return new RoundedAmount(amount + firstDifference + secondDifference, firstDifference + secondDifference, currencyId);
        }
    }
}
