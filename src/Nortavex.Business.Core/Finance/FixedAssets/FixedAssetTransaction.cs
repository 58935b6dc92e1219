namespace Nortavex.Business.Finance.FixedAssets
{
    using System;

    /// <summary>
    /// A finite type class representing a transaction that can occur on a fixed asset.
    /// </summary>
    public class FixedAssetTransaction
    {
        /// <summary>
        /// Immutable. The amount's sign and currency are taken as given, with no check.
        /// </summary>
        public FixedAssetTransaction(long currencyId, decimal amount, FixedAssetTransactionType type, DateTime date)
        {
            this.CurrencyId = currencyId;
            this.Amount = amount;
            this.Type = type;
            this.Date = date;
        }

        public long CurrencyId { get; }

        public decimal Amount { get; }

        public FixedAssetTransactionType Type { get; }

        public DateTime Date { get; }
    }
}
