namespace Nortavex.Connectivity.eBilling.Interfaces
{
    /// <summary>
    /// One line of an electronic invoice.
    /// </summary>
    public class EBillingDataRow
    {
        public string ProductCode { get; set; }

        public string ProductVariantCode { get; set; }

        public string Text { get; set; }

        public decimal Quantity { get; set; }

        public string UnitCode { get; set; }

        /// <summary>The quantity the prices refer to.</summary>
        public decimal PriceBasis { get; set; }

        public decimal PriceNetBeforeDiscount { get; set; }

        /// <summary>Discount per price basis.</summary>
        public decimal PriceDiscount { get; set; }

        public decimal PriceNet { get; set; }

        /// <summary>Total allowance of the line.</summary>
        public decimal DiscountAmount { get; set; }

        public decimal AmountNet { get; set; }

        public decimal AmountTax { get; set; }

        public decimal TaxPercent { get; set; }
    }
}
