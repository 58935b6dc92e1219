/*
 * Plain data holder for one document's id, currency, total amount, date and financial account id,
 * with no checks on any value.
 */
namespace Nortavex.Business.Finance.GeneralLedger
{
    public class OutstandingAccountsDocumentDTO
    {
        public long DocumentId { get; set; }
        public long DocumentCurrencyId { get; set; }
        public decimal DocumentAmountTotal { get; set; }
        public System.DateTime DocumentDate { get; set; }
        public long DocumentFinancialAccountId { get; set; }
    }
}
