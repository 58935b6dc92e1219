/*
 * Plain data holders for a parsed bank account statement: a header with balances and totals, and
 * the statement entries, which are either standalone rows or batches that carry their own rows.
 * AccountStatementDataRow and AccountStatementDataBatch both inherit the booking, currency and
 * amount fields of AccountStatementDataRowBase. These classes have no logic or validation, so
 * whoever fills them decides which nullable values are set.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business.Finance.CashManagement
{
    public class AccountStatementData
    {
        public string Id { get; set; }
        public DateTime Date { get; set; }
        public PaymentStatementType Type { get; set; }
        public string AccountIban { get; set; }
        /// <summary>
        /// The nullable balances and total can be left null, which a reader can tell apart from a
        /// real zero.
        /// </summary>
        public decimal? OpeningBalance { get; set; }
        public decimal? ClosingBalance { get; set; }
        public decimal? TotalAmount { get; set; }
        public BankTransactionType TotalAmountType { get; set; }
        public decimal CalculatedTotalAmount { get; set; }
        public int TransactionCount { get; set; }
        public long CurrencyId { get; set; }
    }

    public class AccountStatementRowsData
    {
        /// <summary>
        /// Neither collection is initialized here, so both stay null until a caller assigns them.
        /// </summary>
        public ICollection<AccountStatementDataRow> Rows { get; set; }
        public ICollection<AccountStatementDataBatch> Batches { get; set; }
    }

    public class AccountStatementDataRowBase
    {
        public BankTransactionType TransactionType { get; set; }
        public int NodeOrder { get; set; }
        public string UniqId { get; set; }
        public long AccountCurrencyId { get; set; }
        public long TransactionCurrencyId { get; set; }
        public decimal ExchangeRate { get; set; }
        public decimal Amount { get; set; }
        /// <summary>
        /// AccountStatementDataRow and AccountStatementDataBatch both get these fields, so code
        /// that handles the base type can read a row and a batch the same way.
        /// </summary>
        public decimal? AccountCurrencyAmount { get; set; }
        public decimal CalculatedAccountCurrencyAmount { get; set; }
        public DateTime BookingDate { get; set; }
        public DateTime ValueDate { get; set; }
        public string BankTransactionCode { get; set; }
        public string AdditionalInfo { get; set; }
    }

    public class AccountStatementDataRow : AccountStatementDataRowBase
    {
        public string CreditorAgentReferenceInformation { get; set; }
        public string CreditorReferenceInformation { get; set; }
        public string AdditionalCreditorReferenceInformation { get; set; }
        public CreditorReferenceType? CreditorReferenceInformationType { get; set; }
        public string UnstructuredCreditorReferenceInformation { get; set; }
        public string DebtorName { get; set; }
        public string CreditorName { get; set; }
        public string DebtorAddress { get; set; }
        public string CreditorAddress { get; set; }
        public bool IsReversal { get; set; }
        public bool IsCharge { get; set; }
    }

    public class AccountStatementDataBatch : AccountStatementDataRowBase
    {
        public string MessageId { get; set; }
        public int NumberOfTransactions { get; set; }

        /// <summary>
        /// The list is created in the constructor and has no setter, so it is never null and
        /// callers can only add to it, not replace it.
        /// </summary>
        public List<AccountStatementDataRow> Rows { get; }

        public AccountStatementDataBatch()
        {
            Rows = new List<AccountStatementDataRow>();
        }
    }
}
