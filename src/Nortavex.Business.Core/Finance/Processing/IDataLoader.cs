/*
 * Read-side contract for statement processing: loads statements, their items and batch items, bank
 * accounts and documents by id or message id, finds related payments, refunds and open documents,
 * and fetches payment order items, the current employee id and a currency calculator.
 */
using System.Collections.Generic;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing
{
    // ReSharper disable once InconsistentNaming
    public interface IDataLoader
    {
        IEnumerable<IFinancialStatementItem> LoadStatementRows(long financialStatementId);
        IEnumerable<FinancialStatementBatchItem> LoadReferencingFinancialStatementBatchItems(long financialStatementId);
        FinancialStatementItem LoadStatementRow(long financialStatementItemId);
        BankAccount LoadBankAccount(long bankAccountId);
        DocumentData LoadDocumentData(long documentId);
        FinancialDocumentData LoadFinancialDocument(long documentId);

        /// <summary>
        /// Debtor payments related to an invoice are narrowed by an amount; the debtor refund
        /// lookup takes the same inputs.
        /// </summary>
        IEnumerable<DebtorPayment> FindRelatedDebtorPayments(DocumentData invoice, decimal amount);
        /// <summary>
        /// Looks up by message id together with a bank account id; the batch item id lookup uses
        /// the same pair.
        /// </summary>
        FinancialStatement LoadStatementByMessageId(string messageId, long bankAccountId);
        IEnumerable<long> LoadStatementBatchItemIdsByMessageId(string messageId, long bankAccountId);

        IEnumerable<DebtorRefund> FindRelatedDebtorRefunds(DocumentData invoice, decimal amount);
        IEnumerable<CreditorPayment> FindRelatedCreditorPayments(DocumentData invoice);
        IEnumerable<DocumentData> FindRelatedCreditorOpenDocuments(DocumentData document);
        IEnumerable<DocumentData> FindRelatedDebtorOpenDocuments(DocumentData document);
        IEnumerable<DocumentData> FindAccountOpenDocuments(long accountId);
        /// <summary>
        /// Searches documents by counterparty name, limited by bank account, currency and
        /// transaction type.
        /// </summary>
        IEnumerable<DocumentData> FindDocumentsByCounterPartyName(string counterPartyName, long bankAccountId, long currencyId, BankTransactionType transactionType);
        /// <summary>
        /// Unconfirmed and confirmed line ids of one payment order come from separate calls.
        /// </summary>
        IEnumerable<long> GetUnconfirmedPaymentOrderLineIds(long paymentOrderId);
        IEnumerable<long> GetConfirmedPaymentOrderLineIds(long paymentOrderId);

        PaymentOrderItem GetPurchasePaymentOrderItemData(long paymentOrderItemId);
        PaymentOrderItem GetSalesPaymentOrderItemData(long paymentOrderItemId);
        /// <summary>
        /// Related items are found by document id, document number and instruction date, separately
        /// for debtor and creditor.
        /// </summary>
        PaymentOrderItem FindRelatedDebtorPaymentOrderItemData(long documentId, string documentNumber, System.DateTime instructionDate);
        PaymentOrderItem FindRelatedCreditorPaymentOrderItemData(long documentId, string documentNumber, System.DateTime instructionDate);
        /// <summary>
        /// These two take the order as an ItemUniqueId, then select by item id or by original
        /// document id.
        /// </summary>
        PaymentOrderItem GetPaymentOrderItemData(ItemUniqueId paymentOrderId, long paymentOrderItemId);
        PaymentOrderItem GetPaymentOrderItemDataForDocument(ItemUniqueId paymentOrderId, long originalDocumentId);

        long GetCurrentEmployeeId();
        ICurrencyCalculator GetCurrencyCalculator();
        PaymentOrder GetPaymentOrder(string statusReportMessageId);
        FinancialStatement LoadStatement(ItemUniqueId statementId);
    }
}
