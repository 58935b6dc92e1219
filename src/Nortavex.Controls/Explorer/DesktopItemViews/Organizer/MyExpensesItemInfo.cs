/*
 * One expense row: its date, text, amount and the currency that amount is in.
 */
using System;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    public class MyExpensesItemInfo : DesktopBaseItemInfo
    {
        public DateTime Date { get; set; }
        public String Text { get; set; }
        public decimal ExpenseAmount { get; set; }
        public String ExpenseCurrency { get; set; }
    }
}
