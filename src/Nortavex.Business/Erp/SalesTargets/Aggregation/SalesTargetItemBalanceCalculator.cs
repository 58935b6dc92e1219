/*
 * Loads every personnel row of one target item and adds each month's amount column, summed across
 * the rows, into a `YearAmountInfo`.
 */
using System;
using OblaTec.BW2Browser;
using Nortavex.Utils;

namespace Nortavex.Business.ERP.SalesTargets.Aggregation
{
    public class SalesTargetItemBalanceCalculator
    {
        private readonly Portal Portal;

        public SalesTargetItemBalanceCalculator(Portal portal)
        {
            Portal = portal;
        }

        public YearAmountInfo CalculateTargetItemBalance(long id)
        {
            var ret = new YearAmountInfo();
            string command = $"SELECT * FROM terpSalesTargetsItemsPersonnels WHERE SalesTargetItemPersonnel_SalesTargetItem_ID={id}";
            var answer = Portal.GetTableNoCacheUpdate(command);
            // With no rows, every month stays at 0.
            for (int i = 0; i < answer.RowCount; i++)
            {
                foreach (MonthShort month in Enum.GetValues(typeof(MonthShort)))
                {
                    ret.AddAmount(month, answer.GetValueAsDecimal(i, GetMonthAmountPropertyName(month)));
                }
            }
            return ret;
        }

        /// <summary>
        /// Builds the column name from the enum member name. A member named M reads
        /// `SalesTargetItemPersonnel_AmountMCC`, so each member needs a column with a matching
        /// name.
        /// </summary>
        string GetMonthAmountPropertyName(MonthShort monthOfYear)
        {
            return "SalesTargetItemPersonnel_Amount" + Enum.GetName(typeof(MonthShort), monthOfYear) + "CC";
        }
    }
}
