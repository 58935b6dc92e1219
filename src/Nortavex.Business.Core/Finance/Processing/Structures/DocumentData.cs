/*
 * Shared data for the creditor and debtor documents built from bank transactions. It also provides
 * the document's id once SetUniqueId has been called. Data comes in two steps. The first
 * CopyProperties takes the master data of a related document. The second CopyProperties fills the
 * missing company, site and bank account from the transaction, rejects a conflict with values
 * already set, and then overwrites amount, date, currency and rates. The assertion methods check
 * that an existing document matches a transaction before the two are related.
 */
using System;
using Nortavex.Business.Finance.Processing.Utils;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing.Structures
{
    public abstract class DocumentData : IDocumentIdProvider
    {
        /// <summary>
        /// Read through UniqueId, so the value is whatever SetUniqueId last stored.
        /// </summary>
        public long DocumentId
        {
            get { return UniqueId.Id; }
        }

        public ItemUniqueId UniqueId { get; private set; }
        public string RelationGuid;

        public void SetUniqueId(ItemUniqueId uniqueId)
        {
            UniqueId = uniqueId;
        }

        public string DocumentNumber { get; set; }
        public DateTime DocumentDate { get; set; }
        public long BankAccountId { get; set; }
        public long CompanyId { get; set; }
        public long CompanySiteId { get; set; }
        public long AccountId { get; set; }
        public long AccountContactId { get; set; }
        public long FinancialAccountId { get; set; }
        public long ProjectId { get; set; }
        public long PersonnelId { get; set; }
        public long LanguageId { get; set; }

        public string DebtorRelationGuid { get; set; }

        public long CurrencyId { get; set; }
        public decimal CurrencyRate { get; set; }
        public decimal Amount { get; set; }
        public decimal BankAccountCurrencyRate { get; set; }

        public DateTime ClearingDate { get; set; }

        /// <summary>
        /// Cleared means the edit status is Closed; the create commands use this to reject cleared
        /// sources.
        /// </summary>
        public bool IsCleared => DocumentStatus == DocumentEditStatus.Closed;
        public bool HasFinancialStatementItemRelation { get; set; }

        /// <summary>
        /// Zero in this base; subclasses may override it with their own sign.
        /// </summary>
        public virtual int BalanceSign => 0;

        public long CompanyCurrencyId { get; set; }
        public DocumentEditStatus DocumentStatus { get; set; }
        public virtual DocumentType DocumentType { get; }

        /// <summary>
        /// Only the bank account is compared; it throws FinancialStatementProcessingException on a
        /// mismatch.
        /// </summary>
        public void AssertTransactionBankAccountEqualsDocumentBankAccount(long transactionBankAccountId)
        {
            if (BankAccountId != transactionBankAccountId)
            {
                throw new FinancialStatementProcessingException(
                    string.Format("Bank account {0} for Document {1} does not match transaction bank account {2}",
                        BankAccountId, DocumentNumber, transactionBankAccountId));
            }
        }

        /// <summary>
        /// Checks currency, amount and bank account in that order and throws ArgumentException at
        /// the first mismatch. An amount of 100.00 against a transaction of 100.01 fails.
        /// </summary>
        public void AssertBankTransactionPropertiesEqualDocumentProperties(IBankTransaction bankTransaction)
        {
            if (CurrencyId != bankTransaction.TransactionCurrencyId)
            {
                throw new ArgumentException("Document currency does not match bank transaction currency");
            }

            if (Amount != bankTransaction.Amount)
            {
                throw new ArgumentException("Document amount does not match bank transaction amount");
            }

            if (BankAccountId != bankTransaction.BankAccount.Id)
            {
                throw new ArgumentException("Document bank account does not match bank transaction bank account");
            }
        }

        /// <summary>
        /// Copies identity and master data only. Amount, date, currency rate and document number
        /// are not copied, and the status is reset.
        /// </summary>
        public void CopyProperties(DocumentData document)
        {
            CompanyId = document.CompanyId;
            CompanySiteId = document.CompanySiteId;
            AccountId = document.AccountId;
            AccountContactId = document.AccountContactId;
            CurrencyId = document.CurrencyId;
            ProjectId = document.ProjectId;
            BankAccountId = document.BankAccountId;
            FinancialAccountId = document.FinancialAccountId;
            RelationGuid = document.RelationGuid;
            DebtorRelationGuid = document.DebtorRelationGuid;
            PersonnelId = document.PersonnelId;
            CompanyCurrencyId = document.CompanyCurrencyId;
            // New documents start as Released whatever the source's status, so a copy never
            // inherits the source's Closed state.
            DocumentStatus = DocumentEditStatus.Released;
        }

        /// <summary>
        /// Company, site and bank account act as fill-or-verify: zero takes the transaction's
        /// value, any other value must match it. This is why callers copy source documents first.
        /// </summary>
        public void CopyProperties(IBankTransaction bankTransaction, IDataLoader loader)
        {
            if (CompanyId == 0)
            {
                CompanyId = bankTransaction.BankAccount.CompanyId;
            }
            else if (CompanyId != bankTransaction.BankAccount.CompanyId)
            {
                throw new ArgumentException(
                    string.Format(
                        "Transaction bank account has a wrong company. Expecting {0}, actual {1}",
                        CompanyId, bankTransaction.BankAccount.CompanyId));
            }

            if (CompanySiteId == 0)
            {
                CompanySiteId = bankTransaction.BankAccount.CompanySiteId;
            }
            else if (CompanySiteId != bankTransaction.BankAccount.CompanySiteId && bankTransaction.BankAccount.CompanySiteId != 0)
            {
                throw new ArgumentException(
                    string.Format(
                        "Transaction bank account has a wrong company site. Expecting {0}, actual {1}",
                        CompanySiteId, bankTransaction.BankAccount.CompanySiteId));
            }

            if (BankAccountId == 0)
            {
                this.BankAccountId = bankTransaction.BankAccount.Id;
            }
            else if (this.BankAccountId != bankTransaction.BankAccount.Id)
            {
                throw new ArgumentException("Wrong bank transaction account");
            }

            // These fields always come from the transaction and overwrite values copied from a
            // source document.
            Amount = bankTransaction.Amount;
            // The date follows the bank account's booking-date mode; see
            // BankTransactionDateHelper.
            DocumentDate = BankTransactionDateHelper.GetDateForProcessing(bankTransaction);
            CurrencyId = bankTransaction.TransactionCurrencyId;
            // Uses CompanyId as it stands after the fill-or-verify step above.
            CompanyCurrencyId = loader.GetCurrencyCalculator().GetCompanyCurrency(CompanyId).Id;
            DocumentStatus = DocumentEditStatus.Released;

            var calculator = new BankTransactionCurrencyRateCalculator();
            var currencyCalculator = loader.GetCurrencyCalculator();
            // Example: a transaction in the company currency gets a rate of 1.0. One with
            // AccountCurrencyAmount 110 on an Amount of 100 gets a bank account rate of 1.1 after
            // rounding.
            CurrencyRate = calculator.GetCurrencyRate(bankTransaction, currencyCalculator);
            BankAccountCurrencyRate = calculator.GetBankAccountCurrencyRate(bankTransaction, currencyCalculator);
        }
    }
}
