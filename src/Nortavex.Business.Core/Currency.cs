namespace Nortavex.Business
{
    /// <summary>
    /// Represents a currency
    /// </summary>
    public class Currency
    {
        /// <summary>
        /// The exchange rate decimal places
        /// </summary>
        public const int ExchangeRateDecimalPlaces = 9;

        private readonly long m_Id;
        private readonly string m_Code;
        private readonly decimal m_Basis;
        private readonly short m_DecimalPlaces;
        private readonly decimal m_PurchaseAmountRounding;
        private readonly decimal m_SalesAmountRounding;
        private readonly decimal m_PurchaseTaxRounding;
        private readonly decimal m_SalesTaxRounding;

        /// <summary>
        /// The unique Id of the currency
        /// </summary>
        public long Id
        {
            get { return m_Id; }
        }

        /// <summary>
        /// The ISO code for the currency
        /// </summary>
        public string Code
        {
            get { return m_Code; }
        }

        /// <summary>
        /// The relative weight of the currency for exchange rate calculations
        /// </summary>
        public decimal Basis
        {
            get { return m_Basis; }
        }

        /// <summary>
        /// The number of decimal places that should be shown (rounded towards nearest even)
        /// </summary>
        public short DecimalPlaces
        {
            get { return m_DecimalPlaces; }
        }

        /// <summary>
        /// The amount that purchasing amounts in the currency should be rounded to
        /// </summary>
        public decimal PurchaseAmountRounding
        {
            get { return m_PurchaseAmountRounding; }
        }

        /// <summary>
        /// The amount that sales amounts in the currency should be rounded to
        /// </summary>
        public decimal SalesAmountRounding
        {
            get { return m_SalesAmountRounding; }
        }

        /// <summary>
        /// The amount that purchase tax amounts in the currency should be rounded to
        /// </summary>
        public decimal PurchaseTaxRounding
        {
            get { return m_PurchaseTaxRounding; }
        }

        /// <summary>
        /// The amount that sales tax amounts in the currency should be rounded to
        /// </summary>
        public decimal SalesTaxRounding
        {
            get { return m_SalesTaxRounding; }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public Currency(long id, string code, decimal basis, short decimalPlaces, decimal purchaseAmountRounding, decimal salesAmountRounding, decimal purchaseTaxRounding, decimal salesTaxRounding)
        {
            m_Id = id;
            m_Code = code;
            m_Basis = basis;
            m_DecimalPlaces = decimalPlaces;
            m_PurchaseAmountRounding = purchaseAmountRounding;
            m_SalesAmountRounding = salesAmountRounding;
            m_PurchaseTaxRounding = purchaseTaxRounding;
            m_SalesTaxRounding = salesTaxRounding;
        }

    }
}
