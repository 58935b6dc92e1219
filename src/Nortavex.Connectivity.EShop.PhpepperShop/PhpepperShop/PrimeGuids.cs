/*
 * Holds fixed GUID strings, one constant each for product groups, products, variants, variant
 * products, bills of materials, accounts and contacts.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop
{
    /// <summary>
    /// Because these are const, their values are compiled into each place that uses them, so
    /// changing one means rebuilding those callers.
    /// </summary>
    internal static class PrimeGuids
    {
        public const string ProductGroup = "ccb2daa1-c3e0-49d6-8123-31a97c087e96";
        public const string Product = "c52594a8-78a0-48d2-b489-ab7290013dfa";
        public const string Variant = "1d825345-757b-4da8-8c50-751924548817";
        public const string VariantProduct = "6c0f577e-43c8-41a5-9e21-507dec6a7e98";
        public const string BillOfMaterials = "6547eb1b-205a-4049-bed4-16413fe25f28";
        public const string Account = "ac83260e-4585-4df0-bc37-8c90649a4e27";
        public const string Contact = "131c25cc-2c4b-4f8a-8783-551db4613042";

    }
}
