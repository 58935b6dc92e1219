/*
 * Derives read-only totals from Items: a summed amount, the first line's currency and a line
 * count. Each is recomputed on every read and gives 0 or null when Items is null.
 */
using System.Linq;

namespace Nortavex.Controls.Preview.CreditDebitNotification
{
    public class CreditDebitNotificationModel : FinancialStatementModel<CreditDebitNotificationItemModel>
    {
        public string Status { get; set; }
        public decimal Amount
        {
            get
            {
                var items = Items;
                if (items == null)
                {
                    return 0m;
                }
                // Debit and credit are added, not netted: lines (10, 0) and (0, 5) total 15.
                return items.Sum(item => item.Debit + item.Credit);
            }
        }
        public string Currency
        {
            get
            {
                return Items?.FirstOrDefault()?.Currency;
            }
        }
        public int Count
        {
            get
            {
                return Items?.Count ?? 0;
            }
        }
    }
}
