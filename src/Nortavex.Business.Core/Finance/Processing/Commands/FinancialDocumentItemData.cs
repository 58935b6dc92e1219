/*
 * Posting dimensions and accounts for one side, debit or credit, of a single financial document.
 */
namespace Nortavex.Business.Finance.Processing.Commands
{
    public class FinancialDocumentItemData
    {
        public long CostUnitId { get; set; }
        public long BusinessUnitId { get; set; }
        public long ProfitCenterId { get; set; }
        public long ProjectId { get; set; }
        public long PersonnelId { get; set; }
        public long FinancialAccountId { get; set; }
        public long TaxcodeId { get; set; }
    }
}
