/*
 * Adds a free-text Information string to each financial statement line.
 */
namespace Nortavex.Controls.Preview.CreditDebitNotification
{
    public class CreditDebitNotificationItemModel : FinancialStatementItemModel
    {
        public string Information { get; set; }
    }
}
