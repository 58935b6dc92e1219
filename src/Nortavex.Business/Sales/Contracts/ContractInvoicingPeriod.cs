/*
 * Works out a contract's invoicing period from a period dimension ID and a start date. The length
 * in months comes from parsing the dimension's code text from the portal cache, so a non-numeric
 * code makes the constructor throw.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BusinessSuite.Sales.Documents;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.Sales.Contracts
{
    public class ContractInvoicingPeriod
    {
        internal ContractInvoicingPeriod(DocumentBase document)
            : this (
                document.Portal,  
                document.Properties["SalesDocument_Abo_Period_Dimension_ID"].ValueAsInt64, 
                document.Properties["SalesDocument_Abo_DatePeriodStart"].ValueAsDateTime)
        {
        }

        public ContractInvoicingPeriod(Portal portal, long periodId, DateTime periodStart)
        {
            // A zero period ID is rejected before the cache lookup.
            if (periodId == 0)
            {
                throw new ArgumentException("periodId");
            }
            this.PeriodId = periodId;
            this.NextPeriodStartDate = periodStart;

            this.PeriodDurationInMonths = Int32.Parse(portal.Cache.GetItemText(this.PeriodId, "[{Dimension_Code}]"));
        }

        public long PeriodId { get; }

        public int PeriodDurationInMonths { get; }

        public DateTime NextPeriodStartDate { get; }

        public DateTime NextPeriodEndDate
        {
            get { return this.GetPeriodEndDateByPeriodStartDate(this.NextPeriodStartDate); }
        }

        public DateTime GetPeriodEndDateByPeriodStartDate(DateTime periodStartDate)
        {
            // The end is the day before the next period starts. A 3-month period starting on the
            // 1st of a month ends on the last day of the third month. AddMonths clamps to the
            // month's end, so a 1-month period starting on the 31st, followed by a 30-day month,
            // ends on the 29th.
            return periodStartDate
                .AddMonths(this.PeriodDurationInMonths)
                .AddDays(- 1);
        }
    }
}
