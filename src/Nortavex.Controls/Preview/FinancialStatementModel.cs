/*
 * Abstract generic model for showing a financial statement: a header with message id, date and
 * bank, and statement rows held in the Items collection it inherits from LayoutGridModel. Because
 * TItem must derive from FinancialStatementItemModel, any concrete statement model can fill a
 * LayoutGridControlBase grid with these rows.
 */
using System;

namespace Nortavex.Controls.Preview
{
    /// <summary>
    /// Modello di dati per la visualizzazione di un estratto conto
    /// </summary>
    public abstract class FinancialStatementModel<TItem> : LayoutGridModel<TItem> where TItem : FinancialStatementItemModel
    {
        public string MessageId { get; set; }

        public DateTime Date { get; set; }

        public string Bank { get; set; }
    }

    /// <summary>
    /// One row of the statement. Each linked document (creditor, debtor, financial, statement) is
    /// carried both as display text and as a long id, and amounts are split into separate Debit and
    /// Credit decimals.
    /// </summary>
    public class FinancialStatementItemModel
    {
        public int Pos { get; set; }

        public long FinancialStatementItemId { get; set; }

        public string FinancialAccountCurrency { get; set; }

        public string Currency { get; set; }

        public decimal Rate { get; set; }

        public DateTime Date { get; set; }

        public DateTime ValueDate { get; set; }

        public string Code { get; set; }

        public string Status { get; set; }

        public int StatusNumber { get; set; }

        public string Error { get; set; }

        public string CreditorDocument { get; set; }

        public long CreditorDocumentId { get; set; }

        public string DebtorDocument { get; set; }

        public long DebtorDocumentId { get; set; }

        public string FinancialDocument { get; set; }

        public long FinancialDocumentId { get; set; }

        public string FinancialStatement { get; set; }

        public long FinancialStatementId { get; set; }

        public decimal Debit { get; set; }

        public decimal Credit { get; set; }

        public string CounterParty { get; set; }

        public string BankTransactionCode { get; set; }
    }
}
