/*
 * Declares parsing an account statement's header and its rows separately.
 */
namespace Nortavex.Business.Finance.CashManagement
{
    public interface IAccountStatement
    {
        AccountStatementData ParseStatementHeader();
        AccountStatementRowsData ParseStatementRows();
    }
}
