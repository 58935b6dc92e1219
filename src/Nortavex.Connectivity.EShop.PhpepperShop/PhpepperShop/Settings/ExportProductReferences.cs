/*
 * Flags that choose which product reference kinds are exported: option, predecessor and successor,
 * combined bitwise.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Settings
{
    using System;

    [Flags]
    public enum ExportProductReferences
    {
        None = 0x0000,
        Option = 0x0001,
        Predecessor = 0x0002,
        Successor = 0x0004,
        /// <summary>
        /// The value -1 sets every bit, so All includes each reference kind.
        /// </summary>
        All = -1
    }
}
