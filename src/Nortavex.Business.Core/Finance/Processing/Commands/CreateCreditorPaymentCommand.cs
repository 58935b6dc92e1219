/*
 * Builds a new creditor payment document, either from an open creditor invoice matched to a bank
 * transaction or from the transaction alone for a given account. The invoice constructor first
 * rejects a currency mismatch and a cleared invoice. It then copies the invoice fields and finally
 * the transaction fields. The transaction step checks company, site and bank account against the
 * values already copied.
 */
using System;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public class CreateCreditorPaymentCommand : CreateDocumentCommand
    {
        public long PaymentOrderId { get; protected set; }

        public CreateCreditorPaymentCommand(IDataLoader dataLoader, CreditorInvoice invoice, IBankTransaction bankTransaction)
        {
            // Invoice and transaction must share a currency; otherwise NotImplementedException is
            // thrown before any document is created.
            if (invoice.CurrencyId != bankTransaction.TransactionCurrencyId)
            {
                throw new NotImplementedException("Creating payments for invoices in another currency is not supported." +
                    string.Format("Invoice currency [{0}], payment currency [{1}]",
                    invoice.CurrencyId, bankTransaction.TransactionCurrencyId));
            }
            if (invoice.IsCleared)
            {
                throw new ArgumentException(
                    "Is it not allowed to created payments for cleared invoices. Invoice " +
                    invoice.DocumentNumber + " is cleared");
            }

            Document = new CreditorPayment();
            Document.CopyProperties(invoice);
            PaymentOrderId = invoice.PaymentOrderId;
            // Set after copying the invoice, which would otherwise overwrite the personnel id with
            // the invoice's value.
            Document.PersonnelId = GetEmployeeId(dataLoader, invoice.PersonnelId);
            Document.CopyProperties(bankTransaction, dataLoader);
        }

        /// <summary>
        /// Without an invoice, company, site and bank account start at zero, so the transaction
        /// fills them in.
        /// </summary>
        public CreateCreditorPaymentCommand(IDataLoader loader, IBankTransaction bankTransaction, long accountId)
        {
            Document = new CreditorPayment();
            Document.CopyProperties(bankTransaction, loader);
            Document.AccountId = accountId;
            Document.PersonnelId = GetEmployeeId(loader, 0);
            Document.DebtorRelationGuid = Guid.NewGuid().ToString();
        }

        /// <summary>
        /// Uses the logged-in employee when the loader reports one (non-zero); otherwise keeps the
        /// given default.
        /// </summary>
        private long GetEmployeeId(IDataLoader dataLoader, long defaultEmployeeId)
        {
            var employeeId = dataLoader.GetCurrentEmployeeId();

            return employeeId != 0 ? employeeId : defaultEmployeeId;
        }

    }
}
