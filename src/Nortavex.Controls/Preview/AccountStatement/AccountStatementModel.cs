/*
 * Adds an opening and a closing balance, as decimals, to a financial statement of statement items.
 */
namespace Nortavex.Controls.Preview.AccountStatement
{
    public class AccountStatementModel : FinancialStatementModel<FinancialStatementItemModel>
    {
        public decimal OpeningBalance { get; set; }

        public decimal ClosingBalance { get; set; }
    }
}
