namespace Nortavex.Business.Finance.FixedAssets
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Nortavex.Utils;

    /// <summary>
    /// Values a fixed asset on one day from an optional opening investment, an optional known book
    /// value and dated transactions. The parameterless constructor leaves every figure at its
    /// default.
    /// </summary>
    public class FixedAssetValuation
    {
        private readonly DateTime valuationDate;

        public FixedAssetValuation()
        {
        }

        public FixedAssetValuation(DateTime valuationDate, InputAmount investment, InputAmount remainingValue, IReadOnlyList<FixedAssetTransaction> transactions)
        {
            // Only the date part is kept, so transactions later on the valuation day still count
            // when the date part of their Date is compared inclusively. The equality check below still needs a
            // midnight time.
            this.valuationDate = valuationDate.Date;

            DateTime? firstInvestmentDate = investment?.Date
                                            ?? transactions
                                                .Where(x => x.Type == FixedAssetTransactionType.Investment)
                                                .Min(x => (DateTime?)x.Date);

            // Without any investment there is nothing to value, so InvestmentDate stays null and
            // all amounts stay 0.
            if (!firstInvestmentDate.HasValue)
            {
                return;
            }

            this.InvestmentDate = firstInvestmentDate;

            // Total remaining investments since first investment.
            decimal TotalInvestmentsSinceFirstInvestment = transactions.Where(x => x.Type == FixedAssetTransactionType.Investment)
                .Where(x => x.Date >= firstInvestmentDate.Value.Date && x.Date.Date <= this.valuationDate)
                .Sum(x => (decimal?)x.Amount) ?? 0;

            // For example, an opening investment of 1000 plus a later investment of 200 gives
            // 1200.
            this.TotalInvestmentAmount = TotalInvestmentsSinceFirstInvestment + (investment?.Amount ?? 0);

            // When a book value is given it replaces the investment total as the starting value.
            var BookValue = (remainingValue?.Amount ?? this.TotalInvestmentAmount);

            // Starting point for calculating sum of depreciations is the 1st investment date and optionally later if the book value was given at later date.
            DateTime depreciationFromDate = DateTimeExtensions.Max(firstInvestmentDate.Value, remainingValue?.Date);

            this.TotalDepreciationAmount = transactions.Where(x => x.Type == FixedAssetTransactionType.Depreciation)
                .Where(x => x.Date >= depreciationFromDate && x.Date.Date <= this.valuationDate)
                .Sum(x => (decimal?)x.Amount) ?? 0;

            this.DepreciationAmountOnValuationDate = transactions.Where(x => x.Type == FixedAssetTransactionType.Depreciation)
                .Where(x => x.Date == this.valuationDate)
                .Sum(x => (decimal?)x.Amount) ?? 0;

            // Remaining investments has to be subtracted from the total depreciation only in case book value is given and calculation of valuation starts from book value date.
            decimal remainingInvestmentsSinceBookValueDate = 0;
            if (remainingValue != null)
            {
                remainingInvestmentsSinceBookValueDate = transactions.Where(x => x.Type == FixedAssetTransactionType.Investment)
                .Where(x => x.Date >= remainingValue.Date && x.Date.Date <= this.valuationDate)
                .Sum(x => (decimal?)x.Amount) ?? 0;
            }

            // For example, a book value of 800 plus a later investment of 100, less 150
            // depreciation, gives 750.
            this.RemainingValue = BookValue + remainingInvestmentsSinceBookValueDate - this.TotalDepreciationAmount;
        }

        public DateTime? InvestmentDate { get; }

        public decimal TotalInvestmentAmount { get; }

        public decimal TotalDepreciationAmount { get; }

        public decimal DepreciationAmountOnValuationDate { get; }

        public decimal RemainingValue { get; }
    }
}
