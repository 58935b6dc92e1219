/*
 * Command that clears creditor documents and also books a cost reduction. It carries the reduction
 * amount and the financial account to post it to, on top of the clearing date and documents it
 * inherits.
 */
using System;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public class ClearCreditorDocumentsWithCostReductionCommand : ClearCreditorDocumentsCommand
    {
        public decimal CostReductionAmount { get; }
        public long CostReductionFinancialAccountId { get; }

        public ClearCreditorDocumentsWithCostReductionCommand(decimal costReduction, long costReductionFinancialAccountId)
        {
            // Zero and negative amounts are rejected with ArgumentException before any property is
            // set.
            if(costReduction <= decimal.Zero)
            { throw new ArgumentException(string.Format("Negative value for [{0}]: [{1:f2}]", nameof(costReduction), costReduction)); }

            this.CostReductionAmount = costReduction;
            this.CostReductionFinancialAccountId = costReductionFinancialAccountId;
        }
    }
}
