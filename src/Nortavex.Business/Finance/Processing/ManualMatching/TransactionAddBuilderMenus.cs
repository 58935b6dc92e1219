/*
 * Base for the menus that add a transaction to a financial statement item: a subclass fills
 * menuFunctions with menu entries and the factories behind them, and CreateBuilder runs the
 * factory for a chosen menu key. The protected helpers open browse dialogs or the document wizard
 * on behalf of the factories and return null or 0 when the user makes no choice. The statement
 * item, its bank account and the account id passed in are shared by all helpers, and
 * CheckAndSetCompanySiteId writes a chosen site back to that bank account.
 */
using System;
using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using Nortavex.Business.Finance.Processing.Builders;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Business.Finance.Processing.Utils;

namespace Nortavex.Business.Finance.Processing.ManualMatching
{
    public abstract class TransactionAddBuilderMenus
    {
        protected readonly BusinessItem wizard;
        protected readonly IDataLoader loader;
        protected readonly FinancialStatementItem financialStatementItem;
        protected readonly long AccountId;

        /// <summary>
        /// Empty after construction; subclasses add the entries that Menus exposes and
        /// CreateBuilder uses.
        /// </summary>
        protected Dictionary<AddBuilderMenu, Func<IProcessingBuilder>> menuFunctions;

        public TransactionAddBuilderMenus(BusinessItem wizard, IDataLoader loader, FinancialStatementItem financialStatementItem, long accountId)
        {
            this.wizard = wizard;
            this.loader = loader;
            this.financialStatementItem = financialStatementItem;
            this.AccountId = accountId;
            this.menuFunctions = new Dictionary<AddBuilderMenu, Func<IProcessingBuilder>>();
        }

        protected Portal Portal
        {
            get { return wizard.Portal; }
        }

        public IEnumerable<AddBuilderMenu> Menus => this.menuFunctions.Keys;

        public IProcessingBuilder CreateBuilder(string menuKey)
        {
            Func<IProcessingBuilder> builderFunc;
            // The search key is a new AddBuilderMenu made from menuKey with null texts and the
            // MatchToDocument type, so a match depends on how AddBuilderMenu compares keys.
            if (!menuFunctions.TryGetValue(new AddBuilderMenu(menuKey, null, null, AddBuilderMenuType.MatchToDocument), out builderFunc))
            {
                return null;
            }

            // A missing key and a registered null factory both give null; a factory may also
            // return null when the user cancels.
            return builderFunc?.Invoke();
        }

        protected long BrowseDebtorDocumentId(long documentBoid)
        {
            MessageBoxButton messageBoxButton = MessageBoxButton.OK;
            // Only closed debtor documents of the given BOID for AccountId can be picked.
            return wizard.Browse(Constants.Sales.Groups.DebtorDocuments.Guid, 0L, 
                string.Format("SalesDocument_BOID = {0} AND SalesDocument_Account_ID = {1} AND SalesDocument_Edit_Status_Dimension_ID = {2}", 
                    documentBoid, AccountId, Constants.Sales.Dimensions.EditStatusClosed.Id), string.Empty, ref messageBoxButton);
        }

        protected long BrowseCreditorDocumentId(long documentBoid)
        {
            MessageBoxButton messageBoxButton = MessageBoxButton.OK;
            return wizard.Browse(Constants.Purchase.Groups.CreditorDocuments.Guid, 0L, 
                string.Format("PurchaseDocument_BOID = {0} AND PurchaseDocument_Account_ID = {1} AND PurchaseDocument_Edit_Status_Dimension_ID = {2}",
                    documentBoid, AccountId, Constants.Purchase.Dimensions.EditStatusClosed.Id), 
                string.Empty, ref messageBoxButton);
        }

        /// <summary>
        /// Runs the wizard for a new single document; null means the dialog was not confirmed.
        /// </summary>
        protected IProcessingBuilder GetCreateSingleFinancialDocumentBuilder()
        {
            FinancialDocumentBuilderWizard financialDocumentBuilderWizard = Portal.CreateTypedItem<FinancialDocumentBuilderWizard>(Constants.Finance.Objects.FinancialDocumentBuilderWizard.Guid, false);
            // Locks the wizard's company to the bank account's company, and its site too when the
            // bank account has one.
            financialDocumentBuilderWizard.SetBankAccount(financialStatementItem.BankAccount);
            FinancialDocumentFinancialAccountValidator financialDocumentFinancialAccountValidator = new FinancialDocumentFinancialAccountValidator();
            // At most one account is fixed: the credit account if the validator finds one,
            // otherwise the debit account, otherwise none. The validator is asked again for the
            // value it returned in the check.
            if (financialDocumentFinancialAccountValidator.GetCreditFinancialAccountId(financialStatementItem) != 0L)
            {
                financialDocumentBuilderWizard.FixCreditFinancialAccount(financialDocumentFinancialAccountValidator.GetCreditFinancialAccountId(financialStatementItem));
            }
            else if (financialDocumentFinancialAccountValidator.GetDebitFinancialAccountId(financialStatementItem) != 0L)
            {
                financialDocumentBuilderWizard.FixDebitFinancialAccount(financialDocumentFinancialAccountValidator.GetDebitFinancialAccountId(financialStatementItem));
            }
            if (financialDocumentBuilderWizard.ShowDialog() != BusinessItem.BW2DialogResult.OK)
            {
                return null;
            }
            // The builder takes the debit and credit data, site and text that the wizard filled
            // when OK was clicked.
            CreateSingleFinancialDocumentBuilder createSingleFinancialDocumentBuilder = new CreateSingleFinancialDocumentBuilder(loader, financialStatementItem, 
                financialDocumentBuilderWizard.DebitItemData, financialDocumentBuilderWizard.CreditItemData, financialDocumentBuilderWizard.CompanySiteId, financialDocumentBuilderWizard.TransactionText);
            return createSingleFinancialDocumentBuilder;
        }

        protected IProcessingBuilder GetFinancialDocumentBuilder()
        {
            MessageBoxButton messageBoxButton = MessageBoxButton.OK;
            // Only single documents can be chosen; a result of 0 is treated as no choice.
            long businessObjectId = wizard.Browse(Constants.Finance.Groups.FinancialDocuments.Guid, 0L, string.Format("FinancialDocument_BOID = {0}", Constants.Finance.Objects.SingleDocument.Id), string.Empty, ref messageBoxButton);
            if (businessObjectId == 0L)
            {
                return null;
            }
            ExistingSingleFinancialDocumentBuilder existingSingleFinancialDocumentBuilder = new ExistingSingleFinancialDocumentBuilder(loader, financialStatementItem, businessObjectId);
            return existingSingleFinancialDocumentBuilder;
        }

        /// <summary>
        /// Returns true without asking when the bank account already has a site. Otherwise the
        /// chosen site is stored on the shared bank account, so later steps, such as SetBankAccount
        /// in the wizard, see it; 0 is stored and false returned when nothing is chosen.
        /// </summary>
        protected bool CheckAndSetCompanySiteId()
        {
            if (financialStatementItem.BankAccount.CompanySiteId != 0L)
            {
                return true;
            }
            financialStatementItem.BankAccount.CompanySiteId = BrowseCompanySiteId();
            return financialStatementItem.BankAccount.CompanySiteId != 0L;
        }

        protected long BrowseCompanySiteId()
        {
            MessageBoxButton messageBoxButton = MessageBoxButton.OK;
            // Offers all sites of the bank account's company; unlike the wizard's site rule, it
            // does not filter on active sites.
            return wizard.Browse(Constants.Organization.Groups.CompanySites.Guid, 0L, string.Format("CompanySite_Company_ID = {0}", financialStatementItem.BankAccount.CompanyId), string.Empty, ref messageBoxButton);
        }
    }
}
