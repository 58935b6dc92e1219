/*
 * Fixed asset transaction kinds with explicit values, Investment 0 and Depreciation 1.
 */
namespace Nortavex.Business.Finance.FixedAssets
{
    public enum FixedAssetTransactionType
    {
        Investment = 0,
        Depreciation = 1
    }
}
