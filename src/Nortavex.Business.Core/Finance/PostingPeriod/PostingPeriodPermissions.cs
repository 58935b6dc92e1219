/*
 * Bit flags, one per ledger area and combinable: Debtors | GeneralLedger is 1 | 4 = 5.
 */
using System;

namespace Nortavex.Business.Finance.PostingPeriod
{
    [Flags]
    public enum PostingPeriodPermissions
    {
        None = 0,
        Debtors = 1 << 0,
        Creditors = 1 << 1,
        GeneralLedger = 1 << 2,
    }
}
