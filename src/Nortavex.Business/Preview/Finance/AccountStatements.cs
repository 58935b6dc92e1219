/*
 * An account statements type that adds nothing to FinancialStatementsBase.
 */
using Nortavex.Previews;

namespace Nortavex.Business.Preview.Finance
{
    public class AccountStatements : FinancialStatementsBase
    {

    }
}
