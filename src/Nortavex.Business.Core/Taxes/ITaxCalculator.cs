namespace Nortavex.Business.Taxes
{
    /// <summary>
    /// Tax amounts can come from a tax code or from a bare percent. RecalculateTax takes the target
    /// code before the source code, so swapping these two long arguments still compiles but inverts
    /// the conversion. For that method, price is the net price, and it is meant to stay the same
    /// after recalculation.
    /// </summary>
    public interface ITaxCalculator
    {
        /// <summary>
        /// întoarce TVA-ul net
        /// </summary>
        decimal GetTaxNet(long taxcodeId, decimal amount);

        /// <summary>
        /// întoarce TVA-ul net
        /// </summary>
        decimal GetTaxNetByPercent(decimal percent, decimal amount);

        /// <summary>
        /// întoarce TVA-ul brut
        /// </summary>
        decimal GetTaxGross(long taxcodeId, decimal amount);

        /// <summary>
        /// întoarce TVA-ul brut
        /// </summary>
        decimal GetTaxGrossByPercent(decimal percent, decimal amount);

        /// <summary>
        /// Întoarce dacă suma este sau nu inclusiv TVA
        /// </summary>
        bool IsInclusive(long taxcodeId);

        /// <summary>
        /// Întoarce dacă taxcodeId are parte nereclamabilă
        /// </summary>
        bool HasNonReclaimablePart(long taxcodeId);

        /// <summary>
        /// Întoarce cota de TVA pentru taxcodeId
        /// </summary>
        decimal GetQuota(long taxcodeId);

        /// <summary>
        /// Întoarce contul contabil pentru taxcodeId
        /// </summary>
        long GetTaxAccountID(long taxcodeId);

        /// <summary>
        /// Recalculează prețul oferit de 'sourceTaxCode' în prețul oferit de target 'targetTaxCode'
        /// a.i. prețul net să fie același
        /// </summary>
        /// <param name="price">prețul net</param>
        /// <param name="targetTaxCodeId">target code</param>
        /// <param name="sourceTaxCodeId">source code</param>
        decimal RecalculateTax(decimal price, long targetTaxCodeId, long sourceTaxCodeId);
    }
}
