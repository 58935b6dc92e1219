/*
 * Computes one accounting period's straight-line depreciation for an asset. It spreads the current
 * remaining value evenly over the months left in the service life and never takes the value below
 * a minimum residual amount.
 */
using Nortavex.Utils;
using System;

namespace Nortavex.Business.Finance.FixedAssets
{
    public class LinearDepreciation
    {
        readonly decimal minRemainingValue;
        readonly DateTime investmentDate;
        readonly DateTime endOfLifeDate;
        readonly IRoundingRule roundingRule;

        public LinearDepreciation(decimal minRemainingValue, int serviceLifeYears, DateTime investmentDate, IRoundingRule roundingRule)
        {
            this.minRemainingValue = minRemainingValue;
            this.investmentDate = investmentDate.FirstDayOfMonth();
            // For an investment in March 2020 with a 5-year life, the life ends on the last day of
            // February 2025.
            this.endOfLifeDate = this.investmentDate.AddYears(serviceLifeYears).AddDays(-1);
            this.roundingRule = roundingRule;
        }

        public decimal CalculateDepreciationAmount(decimal remainingValue, DateTimeInterval accountingPeriod)
        {
            if (remainingValue <= minRemainingValue)
                return 0;

            DateTime valuationDate = investmentDate.Max(accountingPeriod.Start);

            // Once the valuation start lies past the end of life, whatever remains above the
            // minimum is written off in this one period.
            if (valuationDate > endOfLifeDate)
                return remainingValue - minRemainingValue;

            DateTime end = endOfLifeDate.Min(accountingPeriod.End);

            // Merk at endOfLifeDate er MINUS én dag siden ligheten er strengt mindre.

            int allMonths = DifferenceInMonths(endOfLifeDate, valuationDate);
            int remainedMonths = DifferenceInMonths(end, valuationDate);

            // Example: remaining value 1000, minimum 0, the period is 2021 and the life ends in
            // February 2025. allMonths counts January 2021 through February 2025 inclusive, which
            // is 50. remainedMonths is 12, so the share is 1000 × 12 / 50 = 240 before rounding.
            // Min then caps the amount at remainingValue − minRemainingValue.
            return Math.Min(roundingRule.Round(remainingValue * remainedMonths / allMonths).Value, remainingValue - minRemainingValue);
        }

        /// <summary>
        /// Counts months inclusively, so two dates in the same month give 1.
        /// </summary>
        static int DifferenceInMonths(DateTime d1, DateTime d2)
        {
            return (d1.Year * 12 + d1.Month) - (d2.Year * 12 + d2.Month) + 1;
        }
    }
}
