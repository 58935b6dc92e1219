/*
 * Keeps one decimal per `MonthShort` member, starting at zero. Amounts can be replaced or
 * accumulated month by month.
 */
using System;
using System.Collections.Generic;
using Nortavex.Utils;

namespace Nortavex.Business.ERP.SalesTargets.Aggregation
{
    /// <summary>
    /// Class holding amounts for individual months.
    /// </summary>
    public class YearAmountInfo
    {
        /// <summary>
        /// Every month is given 0 in the constructor, so `AddAmount`'s `+=` and `GetAmount` never
        /// meet a missing key.
        /// </summary>
        private readonly Dictionary<MonthShort, decimal> AmountMonths;

        public YearAmountInfo()
        {
            AmountMonths = new Dictionary<MonthShort, decimal>();
            foreach (MonthShort month in Enum.GetValues(typeof(MonthShort)))
            {
                AmountMonths.Add(month, 0);
            }
        }

        /// <summary>
        /// Replaces the month's amount, whereas `AddAmount` adds to it.
        /// </summary>
        public void SetAmount(MonthShort month, decimal amount)
        {
            AmountMonths[month] = amount;
        }

        public void AddAmount(MonthShort month, decimal amount)
        {
            AmountMonths[month] += amount;
        }

        public decimal GetAmount(MonthShort month)
        {
            return AmountMonths[month];
        }
    }
}
