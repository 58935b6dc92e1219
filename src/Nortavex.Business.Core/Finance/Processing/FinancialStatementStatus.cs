/*
 * States are numbered from 1, so the default value 0 names no member.
 */
namespace Nortavex.Business.Finance.Processing
{
    public enum FinancialStatementStatus
    {
        Loaded = 1,
        InProcessing = 2,
        Closed = 3
    }
}
