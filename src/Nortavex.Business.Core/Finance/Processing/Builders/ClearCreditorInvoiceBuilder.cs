/*
 * Decides whether a creditor invoice and its related documents can be cleared, and with which
 * command. Build refuses when any document is already cleared and then asks
 * CreateClearDocumentsCommand for a command. That method uses the plain balance check when the
 * invoice has no cash discount and the discount-aware check otherwise. A null command means
 * nothing is cleared, and the reason is traced with the amounts involved.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Business.Finance.Processing.Utils;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Finance.Processing.Builders {
    internal class ClearCreditorInvoiceBuilder : ClearDocumentsBuilder {
        private CreditorInvoice Invoice { get; }

        public ClearCreditorInvoiceBuilder(IBankTransaction bankTransaction, CreditorInvoice invoice, IEnumerable<DocumentData> documents) : base(bankTransaction, documents) {
            Invoice = invoice;
        }

        /// <summary>
        /// Replaces the base Build because the balance test moves into command creation, where a
        /// cash discount can change it. Returns null rather than an empty collection when nothing
        /// is cleared, so callers must check for null.
        /// </summary>
        public override CommandCollection Build() {
            if (Documents.Any(d => d.IsCleared)) {
                return null;
            }
            var clearingCommand = CreateClearDocumentsCommand();
            if (clearingCommand == null) {
                return null;
            }
            clearingCommand.AddDocuments(Documents);
            return new CommandCollection(clearingCommand);
        }

        protected override ClearDocumentsCommand CreateClearDocumentsCommand() {
            if (Invoice.CashDiscount == 0.00m) {
                return TryCreateClearingCommand();
            }
            return TryCreateClearingCommandCostReduction();
        }

        /// <summary>
        /// Clears only when the documents' balance is exactly zero; any residue, however small, is
        /// traced and returns null.
        /// </summary>
        private ClearCreditorDocumentsCommand TryCreateClearingCommand() {
            var balance = Documents.CalculateBalance();
            if (balance != 0.00m) {
                Trace.Information($"Creditor invoice [{Invoice.DocumentNumber}] with amount [{Invoice.Amount:f2}]" +
                                  $", payment with amount [{BankTransaction.Amount:f2}] and total balance with related documents [{balance:f2}] will not be cleared.");
                return null;
            }
            return new ClearCreditorDocumentsCommand();
        }

        /// <summary>
        /// Takes the amount due on the processing date; if it equals the full invoice amount,
        /// nothing is cleared. Otherwise the gap between the two is added to the documents'
        /// balance, signed by BalanceSign. Example: Amount 100 and 98 due with BalanceSign 1 give
        /// an adjustment of -2, so a documents' balance of 2 nets to zero. The resulting command
        /// then carries the discount and its financial account.
        /// </summary>
        private ClearCreditorDocumentsCommand TryCreateClearingCommandCostReduction() {
            var date = BankTransactionDateHelper.GetDateForProcessing(BankTransaction);
            var amountDueByDate = Invoice.GetAmountDueByDate(date);
            if (amountDueByDate == Invoice.Amount) {
                Trace.Information($"Creditor invoice [{Invoice.DocumentNumber}] had cash discount [{Invoice.CashDiscount:f2}]" +
                                  $" until [{Invoice.CashDiscountValidUntilDate:yyyy-MM-dd}]. Payment on [{date:yyyy-MM-dd}] will not be cleared.");
                return null;
            }
            var balance = Documents.CalculateBalance();
            balance += (amountDueByDate - Invoice.Amount) * Invoice.BalanceSign;
            if (balance != 0.00m) {
                Trace.Information($"Creditor invoice [{Invoice.DocumentNumber}] with amount [{Invoice.Amount:f2}], cash discount [{Invoice.CashDiscount:f2}]" +
                                  $", payment with amount [{BankTransaction.Amount:f2}] and total balance with related documents [{balance:f2}] will not be cleared.");
                return null;
            }
            return new ClearCreditorDocumentsWithCostReductionCommand(Invoice.CashDiscount, Invoice.CashDiscountFinancialAccountId);
        }
    }
}
