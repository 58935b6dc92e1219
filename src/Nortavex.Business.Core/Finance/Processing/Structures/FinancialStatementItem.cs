/*
 * Financial statement row acting as a bank transaction and a statement item, with ids derived from
 * UniqueId. The counterparty helpers pick debtor data for credit transactions and creditor data
 * otherwise.
 */
using Nortavex.Business.Finance.CashManagement;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing.Structures
{
    public class FinancialStatementItem : AccountStatementDataRow, IBankTransaction, IFinancialStatementItem
    {
        public ItemUniqueId UniqueId { get; set; }
        public ItemUniqueId FinancialStatementUniqueId { get; set; }

        /// <summary>
        /// Both ids read UniqueId, so they reflect whatever UniqueId was last set to.
        /// </summary>
        public long Id
        {
            get
            {
                return UniqueId.Id;
            }
        }

        public long FinancialStatementItemId
        {
            get
            {
                return Id;
            }
        }

        public FinancialStatementItemStatus Status { get; set; }

        public BankAccount BankAccount { get; set; }

        public string GetCounterPartyName()
        {
            // A credit transaction has the debtor as counterparty; any other type falls through to
            // the creditor.
            if (TransactionType == BankTransactionType.Credit)
                return this.DebtorName;

            return this.CreditorName;
        }

        public string GetCounterPartyAddress()
        {
            if (TransactionType == BankTransactionType.Credit)
                return this.DebtorAddress;

            return this.CreditorAddress;
        }
    }
}
