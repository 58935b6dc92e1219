/*
 * Migrates sales and purchase prices separately, each for one product variant id.
 */
namespace Nortavex.Business.Products.PriceMigration
{
    /// <summary>
    /// Migrates <see cref="Price"/>s
    /// </summary>
    public interface IPriceMigrationService
    {
        void MigrateSalesPrice(long productVariantId);
        void MigratePurchasePrice(long productVariantId);
    }
}
