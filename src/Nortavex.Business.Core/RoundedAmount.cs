namespace Nortavex.Business
{
    /// <summary>
    /// Represents an amount which has been rounded to a currency
    /// </summary>
    public struct RoundedAmount
    {
        /// <summary>
        /// The new rounded value
        /// </summary>
        public decimal Value;

        /// <summary>
        /// The difference between the original and the new rounded value
        /// </summary>
        public decimal Difference;

        /// <summary>
        /// The currency that the amount has been rounded to
        /// </summary>
        public long CurrencyId;

        /// <summary>
        /// Constructor
        /// </summary>
        public RoundedAmount(decimal value, decimal difference, long currencyId)
        {
            this.Value = value;
            this.Difference = difference;
            this.CurrencyId = currencyId;
        }
    }
}
