/*
 * Rounds to the nearest multiple of RoundToAmount, taking the even multiple on a tie, and returns
 * it with the rounding difference and currency.
 */
using System;

namespace Nortavex.Business
{
    public class ToAmountHalfToEvenRoundingRule : IRoundingRule
    {
        public long CurrencyId { get; }

        public decimal RoundToAmount { get; }

        public ToAmountHalfToEvenRoundingRule(long currencyId, decimal roundToAmount)
        {
            this.CurrencyId = currencyId;
            this.RoundToAmount = roundToAmount;
        }

        public RoundedAmount Round(decimal amount)
        {
            // With step 0.05, 0.125 gives 2.5, which rounds to 2, so 0.10 with a difference of
            // -0.025; a zero step makes the decimal division throw DivideByZeroException.
            decimal roundedAmount = Math.Round(amount / this.RoundToAmount, MidpointRounding.ToEven) * this.RoundToAmount;

            return new RoundedAmount(roundedAmount, roundedAmount - amount, CurrencyId);
        }
    }
}
