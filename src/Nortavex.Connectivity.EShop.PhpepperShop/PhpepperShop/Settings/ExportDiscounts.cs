/*
 * Flags that select which discount kinds are exported, combined bitwise.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Settings
{
    using System;

    [Flags]
    public enum ExportDiscounts
    {
        None = 0x0000,
        ProductGroup = 0x0001,
        AccountGroup = 0x0002,
        ProductAccountGroup = 0x0004,
        Product = 0x0008,
        /// <summary>
        /// The value -1 sets every bit, so All contains each flag, including any added later.
        /// </summary>
        All = -1
    }
}
