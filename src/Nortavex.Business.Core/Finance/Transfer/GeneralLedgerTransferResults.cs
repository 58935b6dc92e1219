/*
 * Tallies transferred and failed documents against a total fixed at construction.
 */
namespace Nortavex.Business.Finance.Transfer
{
    public class GeneralLedgerTransferResults
    {
        public int TransferredCount { get; private set; }
        
        public int FailedCount { get; private set; }

        public int TotalCount { get; }
        
        /// <summary>
        /// Computed on every read from the two counters; no method checks them against TotalCount,
        /// so whether every document is accounted for shows only by comparing the two.
        /// </summary>
        public int TotalProcessed { get { return this.TransferredCount + this.FailedCount; } }

        public GeneralLedgerTransferResults(int totalCount)
        {
            this.TotalCount = totalCount;
        }

        public void IncrementFailedCount()
        {
            this.FailedCount++;
        }
        
        public void IncrementFailedCountBy(int value)
        {
            this.FailedCount += value;
        }
        
        public void IncrementTransferredCount()
        {
            this.TransferredCount++;
        }

        public void IncrementTransferredCountBy(int value)
        {
            this.TransferredCount += value;
        }
    }
}
