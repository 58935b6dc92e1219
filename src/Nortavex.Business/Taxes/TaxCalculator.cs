using OblaTec.BW2Browser;
using System;

namespace Nortavex.Business.Taxes
{
    /// <summary>
    /// Provides methods for tax calculation functionality (Tax codes, VAT, etc.).
    /// </summary>
    public class TaxCalculator: ITaxCalculator
    {
        private Portal m_portal;

        /// <summary>
        /// Initializes a new instance of the TaxCalculator class.
        /// </summary>
        public TaxCalculator(Portal portal)
        {
            m_portal = portal;
        }
        /// <summary>
        /// Calculates the net tax amount based on the specified tax code and amount.
        /// </summary>
        /// <param name="taxcodeId">Specifies the identifier of the tax code.</param>
        /// <param name="amount">Specifies the base amount.</param>
        /// <returns>Net tax amount.</returns>
        public decimal GetTaxNet(long taxcodeId, decimal amount)
        {
            // Returns the tax added on top of a net amount. A tax code of 0, a suspended inclusive
            // code (99.99%) and a tax-only code all give 0.
            decimal percent = 0m;

            if (taxcodeId == 0)
            {
                return 0m;
            }

            percent = m_portal.Cache.GetItemDecimal(taxcodeId, "[{Taxcode_Percent}]");

            // Suspended VAT check...
            if (percent == 99.99m)
            {
                if (IsInclusive(taxcodeId) == true)
                {
                    return 0m;
                }
            }

            // Tax Only check...
            if (m_portal.Cache.GetItemBoolean(taxcodeId, "[{Taxcode_TaxOnly}]") == true)
            {
                return 0m;
            }

            return GetTaxNetByPercent(percent, amount);
        }

        /// <summary>
        /// Tax on a net amount, rounded to cents. For example 100 at 8.1% gives 8.10.
        /// </summary>
        public decimal GetTaxNetByPercent(decimal percent, decimal amount)
        {
            return Math.Round(amount / 100.0m * percent, 2);
        }

        /// <summary>
        /// Calculates the gross tax amount based on the specified tax code and amount.
        /// </summary>
        /// <param name="taxcodeId">Specifies the identifier of the tax code.</param>
        /// <param name="amount">Specifies the base amount.</param>
        /// <returns>Gross amount.</returns>
        public decimal GetTaxGross(long taxcodeId, decimal amount)
        {
            // Returns the tax contained in a gross amount. For suspended inclusive and tax-only
            // codes the whole amount is returned, rounded to cents.
            decimal percent = 0m;

            if (taxcodeId == 0)
            {
                return 0m;
            }

            percent = m_portal.Cache.GetItemDecimal(taxcodeId, "[{Taxcode_Percent}]");

            // Suspended VAT check...
            if (percent == 99.99m)
            {
                if (IsInclusive(taxcodeId) == true)
                {
                    return Math.Round(amount, 2);
                }
            }

            // Tax Only check...
            if (m_portal.Cache.GetItemBoolean(taxcodeId, "[{Taxcode_TaxOnly}]") == true)
            {
                return Math.Round(amount, 2);
            }

            return GetTaxGrossByPercent(percent, amount);
        }

        /// <summary>
        /// Extracts the tax share from a gross amount. For example 108.10 at 8.1% gives 108.10 /
        /// 108.1 * 8.1 = 8.10.
        /// </summary>
        public decimal GetTaxGrossByPercent(decimal percent, decimal amount)
        {
            return Math.Round(amount / (100.0m + percent) * percent, 2);
        }

        /// <summary>
        /// Determines whether the specified tax code is inclusive.
        /// </summary>
        /// <param name="taxcodeId">Specifies the identifier of the tax code.</param>
        /// <returns>Returns a <see cref="System.Boolean"/> value. <see langword="true"/> if tax code is inclusive; otherwise, <see langword="false"/>.</returns>
        /// <remarks>
        /// If taxcodeId is 0 method will return true.
        /// </remarks>
        public bool IsInclusive(long taxcodeId)
        {
            if (taxcodeId == 0)
            {
                return true;
            }

            return TextConverter.ToBoolean(m_portal.Cache.GetItemTextFormatted(taxcodeId, "[{Taxcode_IsInclusive}]"), false);
        }

        /// <summary>
        /// Determines whether the specified tax code has non-reclaimable part.
        /// </summary>
        /// <param name="taxcodeId">Specifies the identifier of the tax code.</param>
        /// <returns>Returns a <see cref="System.Boolean"/> value. <see langword="true"/> if tax code has non-reclaimable part; otherwise, <see langword="false"/>.</returns>
        /// <remarks>
        /// If taxcodeId is 0 method will return false.
        /// </remarks>
        public bool HasNonReclaimablePart(long taxcodeId)
        {
            if (taxcodeId == 0)
            {
                return false;
            }

            return GetQuota(taxcodeId) != 1.0m;
        }

        /// <summary>
        /// Gets value that specifies how the tax is allocated to input tax, tax expense and tax payable/receivable.
        /// </summary>
        /// <param name="taxcodeId">Specifies the identifier of the tax code.</param>
        /// <returns>Returns a <see cref="System.Decimal"/> value. If tax code is 0 method will return 1.</returns>
        public decimal GetQuota(long taxcodeId)
        {
            if (taxcodeId == 0)
            {
                return 1.0m;
            }

            return m_portal.Cache.GetItemDecimal(taxcodeId, "[{Taxcode_Quota}]");
        }

        /// <summary>
        /// Gets the identifier of tax account.
        /// </summary>
        /// <param name="taxcodeId">Specifies the identifier of the tax code.</param>
        /// <returns>Returns a <see cref="System.Int64"/> value. If tax code is 0 method will return 0.</returns>
        public long GetTaxAccountID(long taxcodeId)
        {
            if (taxcodeId == 0)
            {
                return 0;
            }

            // Convert.ToInt64 throws FormatException if the cached text is not a number.
            return Convert.ToInt64(m_portal.Cache.GetItemTextFormatted(taxcodeId, "[{Taxcode_FinancialAccount_ID}]"));
        }

        /// <summary>
        /// Determines the netto price based on specified netto or brutto price and tax code percent.
        /// </summary>
        /// <param name="price">Specifies the netto or brutto price as a base.</param>
        /// <param name="targetTaxCodeId">Specifies the identifier of target tax code</param>
        /// <param name="sourceTaxCodeId">Specifies the identifier of source tax code</param>
        /// <returns>Returns a value that determines the netto price.</returns>
        /// <remarks>
        /// This method takes into account if the given price is inclusive or exclusive and calculates 
        /// net amount and tax according the values given in inclusive and percent fields. 
        /// </remarks>
        public decimal RecalculateTax(decimal price, long targetTaxCodeId, long sourceTaxCodeId)
        {
            // Target code 0, or the same code on both sides, leaves the price unchanged.
            if (targetTaxCodeId == 0 || targetTaxCodeId == sourceTaxCodeId)
            {
                return price;
            }

            // For an inclusive source, the contained tax is removed first to get the net price.
            // For example 108.10 at 8.1% becomes 100.00.
            if (IsInclusive(sourceTaxCodeId) == true)
            {
                decimal taxGross = GetTaxGross(sourceTaxCodeId, price);

                // If GetTaxGross returned the whole amount (suspended or tax-only), subtracting it
                // would leave 0, so the price is kept.
                if (price != taxGross)
                {
                    price -= taxGross;
                }
            }
            
            // For an inclusive target, tax is then added back on the net price. An exclusive
            // target returns the net price.
            if (IsInclusive(targetTaxCodeId) == true)
            {
                price += GetTaxNet(targetTaxCodeId, price);
            }

            return price;
        }
    }
}
