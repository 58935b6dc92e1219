/*
 * Moves a product variant's price fields into separate price items. PriceDataLoader copies the
 * variant's sales or purchase price properties into plain objects. PriceMigrationService opens the
 * variant for writing and creates a price item when the copied object holds any nonzero price. It
 * then clears the migrated fields on the variant and queues both saves into one DB script, which
 * runs inside a transaction. The variant is closed in a finally block, even when the script fails.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Business.Products.PriceMigration
{
    public class PurchasePrice
    {
        public decimal Price { get; set; }

        /// <summary>
        /// Holds the ID read from the purchase price dimension property, not a numeric quantity.
        /// </summary>
        public long PricePerUnit { get; set; }

        public long CurrencyId { get; set; }

        public long ProductId { get; set; }

        public long ProductVariantId { get; set; }

        /// <summary>
        /// True only for exactly zero, so a negative price still counts as non-empty and is
        /// migrated.
        /// </summary>
        public bool Empty => Price == decimal.Zero;
    }

    public class SalesPrice
    {
        public decimal Price01 { get; set; }

        public decimal Price02 { get; set; }

        public decimal Price03 { get; set; }

        public decimal Price04 { get; set; }

        public decimal Price05 { get; set; }

        public long PricePerUnit { get; set; }

        public bool SynchronizePrizes { get; set; }

        public long CurrencyId { get; set; }

        public long ProductId { get; set; }

        public long ProductVariantId { get; set; }

        /// <summary>
        /// All five levels must be zero. A single nonzero level, for example Price03 = 5, makes the
        /// whole price non-empty and causes a price item to be created.
        /// </summary>
        public bool Empty => Price01 == decimal.Zero &&
                             Price02 == decimal.Zero &&
                             Price03 == decimal.Zero &&
                             Price04 == decimal.Zero &&
                             Price05 == decimal.Zero;
    }

    public class PriceDataLoader
    {
        /// <summary>
        /// Copies the five sales price levels, unit dimension, sync flag and sales currency, and
        /// takes ProductVariantId from the item's own ID.
        /// </summary>
        public SalesPrice LoadSalesPrice(BusinessItem biProductVariant)
        {
            return new SalesPrice
            {
                Price01 = biProductVariant.Properties["ProductVariantPrize_SalesPrize01"].ValueAsDecimal,
                Price02 = biProductVariant.Properties["ProductVariantPrize_SalesPrize02"].ValueAsDecimal,
                Price03 = biProductVariant.Properties["ProductVariantPrize_SalesPrize03"].ValueAsDecimal,
                Price04 = biProductVariant.Properties["ProductVariantPrize_SalesPrize04"].ValueAsDecimal,
                Price05 = biProductVariant.Properties["ProductVariantPrize_SalesPrize05"].ValueAsDecimal,
                PricePerUnit = biProductVariant.Properties["ProductVariantPrize_SalesPrizeDimension"].ValueAsInt64,
                SynchronizePrizes = biProductVariant.Properties["ProductVariantPrize_SynchronizePrizes"].ValueAsBoolean,
                CurrencyId = biProductVariant.Properties["ProductVariantPrize_Sales_Currency_ID"].ValueAsInt64,
                ProductVariantId = biProductVariant.ID
            };
        }

        /// <summary>
        /// Only the first purchase price level is read.
        /// </summary>
        public PurchasePrice LoadPurchasePrice(BusinessItem biProductVariant)
        {
            return new PurchasePrice
            {
                Price = biProductVariant.Properties["ProductVariantPrize_PurchasePrize01"].ValueAsDecimal,
                PricePerUnit = biProductVariant.Properties["ProductVariantPrize_PurchasePrizeDimension"].ValueAsInt64,
                CurrencyId = biProductVariant.Properties["ProductVariantPrize_Purchase_Currency_ID"].ValueAsInt64,
                ProductVariantId = biProductVariant.ID
            };
        }
    }

    public class PriceMigrationService : IPriceMigrationService
    {
        private readonly OblaTec.BW2Browser.Portal portal;

        public PriceMigrationService(OblaTec.BW2Browser.Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Opens the variant, copies its sales price into a new sales price item if any level is
        /// nonzero, then clears the sales fields and saves the variant. All saves go through one
        /// script.
        /// </summary>
        public void MigrateSalesPrice(long productVariantId)
        {
            PriceDataLoader loader = new PriceDataLoader();
            BusinessItem biProductVariant = null;

            try
            {
                using (var dbs = portal.CreateDBScript())
                {
                    // The transaction begins in the script and is committed when Execute runs, so
                    // the new price item and the cleared variant are written in one transaction.
                    dbs.AddBeginTransaction();
                    dbs.AddCommitAllTransactionsOnExecute();

                    biProductVariant = portal.OpenItem(productVariantId, BusinessItem.OpenStyle.OpenForWrite);
                    SalesPrice salesPrice = loader.LoadSalesPrice(biProductVariant);

                    // An all-zero price creates no price item, but the variant's sales fields are
                    // still cleared below.
                    if (!salesPrice.Empty)
                    {
                        CreateSalesProductPriceToDbScript(dbs, salesPrice);
                    }

                    // Runs after LoadSalesPrice, so the values are already copied into salesPrice.
                    // It clears the five levels and the sync flag, while the unit dimension and
                    // currency stay on the variant.
                    ClearSalesPriceFromProduct(biProductVariant);

                    // This only queues the save into the script. Nothing reaches the database
                    // until dbs.Execute.
                    biProductVariant.SaveAndCloseToDBScript(dbs, false);
                    dbs.Execute();
                }
            }
            finally
            {
                // biProductVariant is still null if OpenItem did not return. Otherwise the variant
                // is closed here even when a later step threw.
                BusinessItem.CloseItemIfOpen(biProductVariant);
            }
        }

        /// <summary>
        /// Does the same as MigrateSalesPrice for the single purchase price level.
        /// </summary>
        public void MigratePurchasePrice(long productVariantId)
        {
            PriceDataLoader loader = new PriceDataLoader();
            BusinessItem biProductVariant = null;

            try
            {
                using (var dbs = portal.CreateDBScript())
                {
                    dbs.AddBeginTransaction();
                    dbs.AddCommitAllTransactionsOnExecute();

                    biProductVariant = portal.OpenItem(productVariantId, BusinessItem.OpenStyle.OpenForWrite);
                    PurchasePrice purchasePrice = loader.LoadPurchasePrice(biProductVariant);

                    if (!purchasePrice.Empty)
                    {
                        CreatePurchaseProductPriceToDbScript(dbs, purchasePrice);
                    }

                    ClearPurchasePriceFromProduct(biProductVariant);

                    biProductVariant.SaveAndCloseToDBScript(dbs, false);
                    dbs.Execute();
                }
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(biProductVariant);
            }
        }

        private void CreateSalesProductPriceToDbScript(DBScript dbs, SalesPrice salesPrice)
        {
            // Sales price levels 01 to 05 map onto Discount01 to Discount05 of the new item, along
            // with product, variant, unit dimension, currency and sync flag. Its save is queued in
            // the caller's script.
            BusinessItem productPrice = dbs.Portal.CreateItem(Constants.Products.Objects.ProductSalesPrice.Guid, false);
            productPrice.Properties["Discount_Product_ID"].Value = salesPrice.ProductId;
            productPrice.Properties["Discount_ProductVariant_ID"].Value = salesPrice.ProductVariantId;
            productPrice.Properties["Discount_PrizeDimension"].Value = salesPrice.PricePerUnit;
            productPrice.Properties["Discount_Currency_ID"].Value = salesPrice.CurrencyId;
            productPrice.Properties["Discount_SynchronizeDiscounts"].Value = salesPrice.SynchronizePrizes;
            productPrice.Properties["Discount_Discount01"].Value = salesPrice.Price01;
            productPrice.Properties["Discount_Discount02"].Value = salesPrice.Price02;
            productPrice.Properties["Discount_Discount03"].Value = salesPrice.Price03;
            productPrice.Properties["Discount_Discount04"].Value = salesPrice.Price04;
            productPrice.Properties["Discount_Discount05"].Value = salesPrice.Price05;

            productPrice.SaveAndCloseToDBScript(dbs, false);
        }

        private void CreatePurchaseProductPriceToDbScript(DBScript dbs, PurchasePrice purchasePrice)
        {
            // The single purchase price is stored in Discount01. The purchase item has no sync
            // flag.
            BusinessItem productPrice = dbs.Portal.CreateItem(Constants.Products.Objects.ProductPurchasePrice.Guid, false);
            productPrice.Properties["Discount_Product_ID"].Value = purchasePrice.ProductId;
            productPrice.Properties["Discount_ProductVariant_ID"].Value = purchasePrice.ProductVariantId;
            productPrice.Properties["Discount_PrizeDimension"].Value = purchasePrice.PricePerUnit;
            productPrice.Properties["Discount_Currency_ID"].Value = purchasePrice.CurrencyId;
            productPrice.Properties["Discount_Discount01"].Value = purchasePrice.Price;

            productPrice.SaveAndCloseToDBScript(dbs, false);
        }

        private void ClearSalesPriceFromProduct(BusinessItem biProductVariant)
        {
            biProductVariant.Properties["ProductVariantPrize_SalesPrize01"].Value = null;
            biProductVariant.Properties["ProductVariantPrize_SalesPrize02"].Value = null;
            biProductVariant.Properties["ProductVariantPrize_SalesPrize03"].Value = null;
            biProductVariant.Properties["ProductVariantPrize_SalesPrize04"].Value = null;
            biProductVariant.Properties["ProductVariantPrize_SalesPrize05"].Value = null;
            biProductVariant.Properties["ProductVariantPrize_SynchronizePrizes"].Value = null;
        }

        private void ClearPurchasePriceFromProduct(BusinessItem biProductVariant)
        {
            // Only the price itself is cleared, and the purchase unit dimension and currency stay
            // on the variant.
            biProductVariant.Properties["ProductVariantPrize_PurchasePrize01"].Value = null;
        }
    }
}
