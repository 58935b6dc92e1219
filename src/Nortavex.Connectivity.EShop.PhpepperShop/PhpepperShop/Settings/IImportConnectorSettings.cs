/*
 * Read-only settings for an import: company and site, currency, how existing and duplicate
 * accounts are handled, SalesDocumentBoid, and the product ids used for shipping costs,
 * minimum-order surcharges and collect-on-delivery fees.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Settings
{
    using Business;

    public interface IImportConnectorSettings
    {
        long CompanyId { get; }
        long CompanySiteId { get; }
        Currency Currency { get; }
        bool IgnoreExistingAccounts { get; }
        CheckDuplicateAccountsMode CheckDuplicateAccounts { get; }
        long SalesDocumentBoid { get; }
        long ShippingCostsProductId { get; }
        long MinOrderSurchargesProductId { get; }
        long CollectOnDeliveryFeeProductId { get; }
    }
}
