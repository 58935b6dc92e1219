/*
 * Rolls per-tax-code amounts up into totals per VAT code for a declaration. TaxCodeData rows carry
 * each code's base and booked tax; the two TaxRateData factories sum the bases, recompute the tax
 * from that sum through an ITaxCalculator, and for normal rates log an error when the booked total
 * strays from it. The private constructor leaves the factories as the only way to create one.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

using Nortavex.Business.Taxes;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Finance.VatDeclaration
{
    public class TaxCodeData
    {
        public long TaxcodeId;
        public string TaxCode;
        public int VatCode;
        public decimal Percent;
        public bool TaxOnly;
        public decimal AcquisitionPercent;
        public decimal AmountBase;
        public decimal AmountCalculated;
        public bool IsInclusive;
    }

    public class TaxRateData
    {
        static readonly TraceSource ts = new TraceSource("Business.Financials.GeneralLedger");

        public int VatCode { get; private set; }        
        public decimal Percent { get; private set; }
        public decimal AcquisitionPercent { get; private set; }
        public decimal AmountBase { get; private set; }
        public decimal AmountCalculatedFromBase { get; private set; }

        TaxRateData()
        {
        }

        public static TaxRateData CreateTaxRate(int code, decimal percent, IEnumerable<TaxCodeData> taxCodeAmounts, ITaxCalculator taxCalculator)
        {
            // taxCodeAmounts is enumerated several times here and again in the check, so a lazy
            // query runs once per pass.
            var amountBase = taxCodeAmounts.Sum(x => x.AmountBase);
            var amountCalculated = taxCodeAmounts.Sum(x => x.AmountCalculated);
            // The stored tax is this recomputed value; the summed booked amount only feeds the
            // check and is not kept.
            var amountCalculatedFromBase = taxCalculator.GetTaxNetByPercent(percent, amountBase);
            AssertCalculatedAmountDifference(amountCalculated, amountCalculatedFromBase, taxCodeAmounts);

            return new TaxRateData
            {
                VatCode = code,
                Percent = percent,
                AmountBase = amountBase,
                AmountCalculatedFromBase = amountCalculatedFromBase,
            };
        }

        /// <summary>
        /// Sets AcquisitionPercent, leaves Percent at zero, and runs no difference check.
        /// </summary>
        public static TaxRateData CreateAcquisitionTaxRate(int code, decimal acquisitionPercent, IEnumerable<TaxCodeData> taxCodeAmounts, ITaxCalculator taxCalculator)
        {
            var amountBase = taxCodeAmounts.Sum(x => x.AmountBase);
            var amountCalculatedFromBase = taxCalculator.GetTaxNetByPercent(acquisitionPercent, amountBase);

            return new TaxRateData
            {
                VatCode = code,
                AcquisitionPercent = acquisitionPercent,
                AmountBase = amountBase,
                AmountCalculatedFromBase = amountCalculatedFromBase,
            };
        }

        private static void AssertCalculatedAmountDifference(decimal calculatedAmount, decimal calculatedAmountFromBase, IEnumerable<TaxCodeData> taxCodeAmounts)
        {
            // Flags a gap over 1 percent of the booked amount or a sign mismatch: booked 100.00
            // against 101.50 logs, against 100.80 passes; with booked 0 any nonzero recomputed
            // value logs. It only writes to the trace, and creation goes on.
            if (Math.Abs(calculatedAmount - calculatedAmountFromBase) > Math.Abs(calculatedAmount*0.01m) || Math.Sign(calculatedAmount) != Math.Sign(calculatedAmountFromBase))
            {
                ts.Error1(string.Format("Amount calculated from base {0:f2} for tax codes", taxCodeAmounts.Sum(x => x.AmountBase))
                    + string.Format(" [{0}] {1:f2} differs from sum of amounts", string.Join(",", taxCodeAmounts.Select(x => x.TaxCode)), calculatedAmountFromBase)
                    + string.Format(" in GL {0:f2} by more than 1 percent", calculatedAmount));
            }
        }
    }
}
