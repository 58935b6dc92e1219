/*
 * Byte-backed report kinds; None is 0, so it is the type's default.
 */
namespace Nortavex.Business.Finance.GeneralLedger
{
    public enum AccountBalanceReportType : byte
    {
        None = 0,
        BalanceSheet = 1,
        IncomeStatement = 2,
    }
}
