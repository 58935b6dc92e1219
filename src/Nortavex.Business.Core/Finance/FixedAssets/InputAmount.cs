/*
 * Pairs a positive amount with a date; the constructor throws ArgumentOutOfRangeException for a
 * zero or negative amount or for DateTime.MinValue, and FixedAssetValuation reads both values.
 */
namespace Nortavex.Business.Finance.FixedAssets
{
    using System;

    public class InputAmount
    {
        public InputAmount(decimal amount, DateTime date)
        {
            if (amount <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(amount));
            }

            if (date == DateTime.MinValue)
            {
                throw new ArgumentOutOfRangeException(nameof(date));
            }

            this.Amount = amount;
            this.Date = date;
        }

        public decimal Amount { get; }

        public DateTime Date { get; }
    }
}
