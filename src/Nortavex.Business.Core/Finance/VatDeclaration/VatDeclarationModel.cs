/*
 * Holds the inputs of a VAT declaration and derives every total from them on each read, with a
 * missing optional amount counting as zero. SuppliesPerTaxRate and AcquisitionTax must be set
 * before any total is read, as summing a null sequence throws.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Finance.VatDeclaration
{
    public class VatDeclarationModel
    {
        public string CompanyName;
        public string CompanyUid;
        public VatCategory CompanyUidCategory;
        public DateTime ReportingFrom;
        public DateTime ReportingTill;
        public string VatDeclarationUniqueId;

        public IEnumerable<TaxRateData> SuppliesPerTaxRate;
        public IEnumerable<TaxRateData> AcquisitionTax;

        public decimal? Opted;
        public decimal? InputTaxMaterialAndServices;
        public decimal? InputTaxInvestments;
        public decimal? SubsequentInputTaxDeduction;
        public decimal? InputTaxCorrections;
        public decimal? InputTaxReductions;

        public decimal? SuppliesToForeignCountries;
        public decimal? SuppliesAbroad;
        public decimal? TransferNotificationProcedure;
        public decimal? SuppliesExemptFromTax;
        public decimal? ReductionOfConsideration;

        public decimal? VariousDeduction;

        public decimal? Subsidies;
        public decimal? Donations;

        /// <summary>
        /// Taxable turnover plus all deductions; supplies of 10000 with 2000 abroad give 12000.
        /// </summary>
        public decimal TotalTurnover => TotalTaxableTurnover + (SuppliesToForeignCountries ?? 0) + (SuppliesAbroad ?? 0) + (TransferNotificationProcedure ?? 0) + (SuppliesExemptFromTax ?? 0) + (ReductionOfConsideration ?? 0) + (VariousDeduction ?? 0);

        public decimal TotalTaxableTurnover => SuppliesPerTaxRate.Sum(x => x.AmountBase);

        /// <summary>
        /// Acquisition tax counts in sales tax and again in input tax, so it cancels out: 810 sales
        /// tax, 80 acquisition tax and 300 input tax give 890 minus 380, or 510.
        /// </summary>
        public decimal PayableTax => TotalSalesTax - TotalInputTax;

        public decimal TotalSalesTax => SuppliesPerTaxRate.Sum(x => x.AmountCalculatedFromBase) + TotalAcquisitionTax;

        public decimal TotalInputTax => (InputTaxMaterialAndServicesWithAcquisitionTax ?? 0) + (InputTaxInvestments ?? 0) + (SubsequentInputTaxDeduction ?? 0) - (InputTaxCorrections ?? 0) - (InputTaxReductions ?? 0);

        public decimal TotalDeductions => (SuppliesToForeignCountries ?? 0) + (SuppliesAbroad ?? 0) + (TransferNotificationProcedure ?? 0) + (SuppliesExemptFromTax ?? 0) + (ReductionOfConsideration ?? 0) + (VariousDeduction ?? 0);

        public decimal TotalAcquisitionTax => AcquisitionTax.Sum(x => x.AmountCalculatedFromBase);

        /// <summary>
        /// The addition runs before the comparison; a combined total of zero becomes null, so the
        /// builder leaves the field out.
        /// </summary>
        public decimal? InputTaxMaterialAndServicesWithAcquisitionTax => (InputTaxMaterialAndServices ?? 0) + TotalAcquisitionTax == 0 ? (decimal?)null : (InputTaxMaterialAndServices ?? 0) + TotalAcquisitionTax;
    }
}
