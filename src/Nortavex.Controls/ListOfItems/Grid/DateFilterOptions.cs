/*
 * Flags enum in which each option is a distinct bit, so options combine: for example, Today |
 * Tomorrow is 2 + 16 = 18.
 */
using System;

namespace Nortavex.Controls.ListOfItems.Grid
{
    [Flags]
    public enum DateFilterOptions
    {
        Interval = 1,
        Today = 2,
        Yesterday = 4,
        Lately = 8,
        Tomorrow = 16
    }
}
