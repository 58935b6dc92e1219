/*
 * Declares choosing an account statement parser for the given XML data.
 */
namespace Nortavex.Business.Finance.CashManagement
{
    public interface IAccountStatementParserFactory
    {
        IAccountStatement GetAccountStatementParser(string xmlData);
    }
}
