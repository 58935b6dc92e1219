using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite.Sales.Documents;

namespace Nortavex.Business.Sales.Contracts
{
    /// <summary>
    /// Common base of the contract and the versioned contract: the contract's start date and the
    /// invoicing period that each generated invoice moves on.
    /// </summary>
    public abstract class ContractBase : DocumentBase
    {
        protected BusinessProperty PropertyStartDate
        {
            get { return Properties["SalesDocument_DateStart"]; }
        }

        protected BusinessProperty PropertyNextPeriodStartDate
        {
            get { return Properties["SalesDocument_Abo_DatePeriodStart"]; }
        }

        public ContractInvoicingPeriod InvoicingPeriod
        {
            get { return new ContractInvoicingPeriod(this); }
        }

        /// <summary>
        /// After an invoice for the next period: that period starts the day after the invoiced one
        /// ends, the invoice count goes up by one and the due date (the next invoice's date) moves
        /// on by the period's months.
        /// </summary>
        public void SetNextInvoicingPeriod()
        {
            var period = InvoicingPeriod;
            PropertyNextPeriodStartDate.ManagedValue = period.NextPeriodEndDate.AddDays(1);

            var actualInvoices = Properties["SalesDocument_Abo_ActualInvoices"];
            actualInvoices.ManagedValue = actualInvoices.ValueAsInt32 + 1;

            var dateDue = Properties["SalesDocument_DateDue"];
            if (!dateDue.IsEmpty)
            {
                dateDue.ManagedValue = dateDue.ValueAsDateTime.AddMonths(period.PeriodDurationInMonths);
            }
        }
    }
}
