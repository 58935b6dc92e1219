/*
 * Byte values start at 1, so the default 0 matches neither Credit nor Debit.
 */
namespace Nortavex.Business.Finance.Processing.Structures
{
    public enum CreditDebitType : byte
    {
        Credit = 1,
        Debit = 2,
    }
}
