/*
 * Builds a debtor payment document from an uncleared debtor invoice plus a bank transaction, or
 * from the transaction alone for an account. Unlike the creditor payment, there is no currency
 * check against the transaction. The personnel id comes from the current employee, falling back to
 * the invoice's value.
 */
using System;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public class CreateDebtorPaymentCommand : CreateDocumentCommand
    {
        public CreateDebtorPaymentCommand(IDataLoader loader, DebtorInvoice invoice, IBankTransaction bankTransaction)
        {
            if (invoice.IsCleared)
            {
                throw new ArgumentException(
                    "Is it not allowed to created payments for cleared invoices. Invoice " +
                    invoice.DocumentNumber + " is cleared");
            }

            Document = new DebtorPayment();
            Document.CopyProperties(invoice);
            // Set after the invoice copy, because that copy assigns the invoice's personnel id.
            Document.PersonnelId = GetAssignEmployeeId(loader, invoice.PersonnelId);
            Document.CopyProperties(bankTransaction, loader);
        }

        public CreateDebtorPaymentCommand(IDataLoader loader, IBankTransaction bankTransaction, long accountId)
        {
            Document = new DebtorPayment();
            Document.CopyProperties(bankTransaction, loader);
            Document.AccountId = accountId;
            // Passing zero as the default means the id stays zero when no current employee is
            // known.
            Document.PersonnelId = GetAssignEmployeeId(loader, 0);
            Document.DebtorRelationGuid = Guid.NewGuid().ToString();
        }

        /// <summary>
        /// Returns the current employee id when it is non-zero, else the given default.
        /// </summary>
        private long GetAssignEmployeeId(IDataLoader dataLoader, long defaultEmployeeId)
        {
            var employeeId = dataLoader.GetCurrentEmployeeId();

            return employeeId != 0 ? employeeId : defaultEmployeeId;
        }
    }
}
