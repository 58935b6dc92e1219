/*
 * Picks the date used for processing a bank transaction. The bank account's mode decides whether
 * the booking date or the value date is preferred. Whichever is preferred falls back to the other
 * when it is DateTime.MinValue.
 */
using System;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Utils
{
    internal static class BankTransactionDateHelper
    {
        public static DateTime GetDateForProcessing(this IBankTransaction transaction)
        {
            if (transaction.BankAccount.BookingDateProcessingMode == BookingDateProcessingMode.UseBookingDate)
            {
                return transaction.BookingDate != DateTime.MinValue ? transaction.BookingDate : transaction.ValueDate;
            }
            return transaction.ValueDate != DateTime.MinValue ? transaction.ValueDate : transaction.BookingDate;
        }
    }
}
