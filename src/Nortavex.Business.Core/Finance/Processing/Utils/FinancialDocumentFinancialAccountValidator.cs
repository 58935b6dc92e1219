/*
 * Relates a bank transaction's direction to the bank account's financial account. A Credit
 * transaction places it on the debit side, and a Debit transaction places it on the credit side.
 */
using System;
using Nortavex.Business.Finance.CashManagement;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.Utils
{
    public class FinancialDocumentFinancialAccountValidator
    {
        public long GetDebitFinancialAccountId(IBankTransaction bankTransaction)
        {
            if (bankTransaction.TransactionType == BankTransactionType.Credit)
            {
                return bankTransaction.BankAccount.FinancialAccountId;
            }

            // Returns 0 when the bank account is not on this side for this transaction.
            return 0;
        }

        public long GetCreditFinancialAccountId(IBankTransaction bankTransaction)
        {
            if (bankTransaction.TransactionType == BankTransactionType.Debit)
            {
                return bankTransaction.BankAccount.FinancialAccountId;
            }

            return 0;
        }

        public bool AreAccountsValid(IBankTransaction bankTransaction, long debitFinancialAccountId,
            long creditFinancialAccountId)
        {
            // A missing (0) or identical pair of accounts throws ArgumentException instead of
            // returning false.
            if (debitFinancialAccountId == 0 || creditFinancialAccountId == 0 ||
                debitFinancialAccountId == creditFinancialAccountId)
            {
                throw new ArgumentException(
                    "Debit and credit financial accounts should be defined and should be different");
            }

            // Example: with bank financial account 100 and a Credit transaction, debit 100 and
            // credit 200 gives true, while debit 200 and credit 100 gives false. Any non-Credit
            // type checks the credit side instead.
            if (bankTransaction.TransactionType == BankTransactionType.Credit)
            {
                return debitFinancialAccountId == bankTransaction.BankAccount.FinancialAccountId;
            }

            return creditFinancialAccountId == bankTransaction.BankAccount.FinancialAccountId;
        }
    }
}
