/*
 * Item states: Open is 0 and the default, Linked 1, ReferenceFound 2.
 */
namespace Nortavex.Business.Finance.Processing
{
    public enum FinancialStatementItemStatus
    {
        Open = 0,
        Linked,
        ReferenceFound
    }
}
