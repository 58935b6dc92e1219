/*
 * Turns the per-tax-code amounts of a VatDeclarationData into a VatDeclarationModel. Calculate
 * copies the company and period fields. It sums base or calculated amounts for fixed VAT codes
 * into nullable totals, and builds TaxRateData lists from the code 200 rows and from codes 380 to
 * 389. A total is null when no row of its code has a nonzero amount, which keeps a missing figure
 * apart from zero. The class holds no state between calls.
 */
namespace Nortavex.Business.Finance.VatDeclaration
{
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Taxes;
using Nortavex.Utils;

internal class VatDeclarationCalculator
{
    public VatDeclarationModel Calculate(VatDeclarationData data)
    {
        // This runs before the model is built. It throws ArgumentException when one code in 380 to
        // 389 has rows with differing acquisition percents, and then no model is returned.
        var acquisitionData = this.GetAcquisitionTax(data.VatAmounts);

        // The totals for codes 415, 420, 235 and 280 are sign-flipped; a null total times -1 stays
        // null, so a missing figure does not become zero. The input tax totals (400 to 420) come
        // from AmountCalculated, the others from AmountBase.
        var model = new VatDeclarationModel
        {
            ReportingFrom = this.GetReportingFrom(data.PreviousReportingTill, data.ReportingTill),
            ReportingTill = data.ReportingTill,
            CompanyName = data.CompanyName,
            CompanyUid = data.CompanyUid,
            VatDeclarationUniqueId = data.VatDeclarationUniqueId,
            CompanyUidCategory = data.CompanyUidCategory,
            Opted = this.GetAmountFromCode(data.VatAmounts, 205),
            InputTaxMaterialAndServices = this.GetAmountCalculatedFromCode(data.VatAmounts, 400),
            InputTaxInvestments = this.GetAmountCalculatedFromCode(data.VatAmounts, 405),
            SubsequentInputTaxDeduction = this.GetAmountCalculatedFromCode(data.VatAmounts, 410),
            InputTaxCorrections = this.GetAmountCalculatedFromCode(data.VatAmounts, 415) * -1,
            InputTaxReductions = this.GetAmountCalculatedFromCode(data.VatAmounts, 420) * -1,
            SuppliesToForeignCountries = this.GetAmountFromCode(data.VatAmounts, 220),
            SuppliesAbroad = this.GetAmountFromCode(data.VatAmounts, 221),
            TransferNotificationProcedure = this.GetAmountFromCode(data.VatAmounts, 225),
            SuppliesExemptFromTax = this.GetAmountFromCode(data.VatAmounts, 230),
            ReductionOfConsideration = this.GetAmountFromCode(data.VatAmounts, 235) * -1,
            VariousDeduction = this.GetAmountFromCode(data.VatAmounts, 280) * -1,
            Subsidies = this.GetAmountFromCode(data.VatAmounts, 900),
            Donations = this.GetAmountFromCode(data.VatAmounts, 910),
            AcquisitionTax = acquisitionData,
            SuppliesPerTaxRate = this.GetSuppliesPerTaxRate(data.VatAmounts)
        };
        return model;
    }

    /// <summary>
    /// If the day after the previous period is the first of a month, the period starts there:
    /// previous till 31 March gives 1 April. Otherwise the start is the first day of the month two
    /// months before reportingTill: previous till 15 March and till 30 June give 30 April, then 1
    /// April.
    /// </summary>
    private DateTime GetReportingFrom(DateTime previousReportingTill, DateTime reportingTill)
    {
        var previousReportingPlus = previousReportingTill.AddDays(1);
        if (previousReportingPlus == previousReportingPlus.FirstDayOfMonth())
        {
            return previousReportingPlus;
        }

        return reportingTill.AddMonths(-2).FirstDayOfMonth();
    }

    /// <summary>
    /// Rows with a zero base are dropped before summing, so rows of 100 and -40 give 60, while only
    /// zero rows or no rows give null rather than 0.
    /// </summary>
    private decimal? GetAmountFromCode(IEnumerable<TaxCodeData> vatAmounts, int code)
    {
        var codeAmounts = vatAmounts.Where(x => x.VatCode == code && x.AmountBase != decimal.Zero);
        if (!codeAmounts.Any())
        {
            return null;
        }

        return codeAmounts.Sum(x => x.AmountBase);
    }

    /// <summary>
    /// This uses the same filtering and null rule as GetAmountFromCode, but on AmountCalculated, so
    /// a row with a base and a zero calculated amount adds nothing here.
    /// </summary>
    private decimal? GetAmountCalculatedFromCode(IEnumerable<TaxCodeData> vatAmounts, int code)
    {
        var codeAmounts = vatAmounts.Where(x => x.VatCode == code && x.AmountCalculated != decimal.Zero);
        if (!codeAmounts.Any())
        {
            return null;
        }

        return codeAmounts.Sum(x => x.AmountCalculated);
    }

    private IEnumerable<TaxRateData> GetSuppliesPerTaxRate(IEnumerable<TaxCodeData> vatAmounts)
    {
        return this.GetTaxRateData(vatAmounts, 200);
    }

    private IEnumerable<TaxRateData> GetAcquisitionTax(IEnumerable<TaxCodeData> vatAmounts)
    {
        return this.GetAcquisitionTaxRateData(vatAmounts, 380, 389);
    }

    /// <summary>
    /// This keeps rows of the given code that have a nonzero base or calculated amount and are not
    /// TaxOnly. It builds one TaxRateData per distinct Percent from the rows that share that
    /// percent. An input with no matching rows gives an empty list.
    /// </summary>
    private IEnumerable<TaxRateData> GetTaxRateData(IEnumerable<TaxCodeData> vatAmounts, int vatCode)
    {
        var result = new List<TaxRateData>();

        var amounts = vatAmounts
            .Where(x => x.VatCode == vatCode && (x.AmountBase != decimal.Zero || x.AmountCalculated != decimal.Zero) && !x.TaxOnly)
            .ToList();

        var percents = amounts.Select(x => x.Percent).Distinct();

        // One calculator is resolved per call and shared by every percent group.
        var taxCalculator = ContainerFactory.GetItem<ITaxCalculator>(null);

        foreach (var percent in percents)
        {
            var tc = amounts.Where(x => x.Percent == percent);
            result.Add(TaxRateData.CreateTaxRate(vatCode, percent, tc, taxCalculator));
        }

        return result;
    }

    /// <summary>
    /// Each code in the inclusive range is handled on its own, so the result holds at most one
    /// entry per code, in ascending code order. Codes with no nonzero base rows are skipped.
    /// </summary>
    private IEnumerable<TaxRateData> GetAcquisitionTaxRateData(IEnumerable<TaxCodeData> vatAmounts, int codeStart, int codeEnd)
    {
        var result = new List<TaxRateData>();

        var taxCalculator = ContainerFactory.GetItem<ITaxCalculator>(null);

        for (var code = codeStart; code <= codeEnd; code++)
        {
            var amounts = vatAmounts
                .Where(x => x.VatCode == code && x.AmountBase != decimal.Zero)
                .ToList();

            if (!amounts.Any())
            {
                //no data
                continue;
            }

            // The single percent passed on for a code is the first row's. Rows that disagree would
            // have no one rate, so the whole calculation stops with an exception instead.
            if (amounts.Any(x => x.AcquisitionPercent != amounts.First().AcquisitionPercent))
            {
                throw new System.ArgumentException(string.Format("Same VAT numeral [{0}] is assigned to tax codes with different percent values", code));
            }

            result.Add(TaxRateData.CreateAcquisitionTaxRate(code, amounts.First().AcquisitionPercent, amounts, taxCalculator));
        }

        return result;
    }
}
}
