/*
 * Read-only settings for an export: company, currency, a test path, the root product category
 * identifier, and which discounts and product references are exported.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Settings
{
    using Business;
 
    public interface IExportConnectorSettings
    {
        long CompanyId { get; }
        Currency Currency { get; }
        string ExportTestPath { get; }
        
        long RootProductCategoryIdentifierId { get; }
        ExportDiscounts ExportDiscounts { get; }
        ExportProductReferences ExportProductReferences { get; }
    }
}
