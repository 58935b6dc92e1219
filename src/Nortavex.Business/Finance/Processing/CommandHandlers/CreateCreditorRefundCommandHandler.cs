/*
 * Turns a creditor refund command into a purchase Refund item. It follows the same steps as the
 * creditor payment handler: create by object GUID, copy the document fields, apply the financial
 * account and rates only when non-zero, and mark both status dimensions released. It then saves
 * through context.DbScript and writes the new UniqueId back onto command.Document. Unlike the
 * payment handler, it sets no payment order, and it sets the bank account with SetPropertyValue
 * rather than SetPropertyManagedValue.
 */
using System;
using OblaTec.BusinessSuite.Financials.Creditors;
using OblaTec.BW2Browser;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class CreateCreditorRefundCommandHandler : Processing.CommandHandlers.CommandHandlerBase<Commands.CreateCreditorRefundCommand>
    {

        public CreateCreditorRefundCommandHandler(Portal portal) : base(portal)
        {
        }

        public override void Handle(Commands.CreateCreditorRefundCommand command, ProcessingContext context)
        {
            if (command == null)
                throw new ArgumentNullException("command");

            var refund = Portal.CreateTypedItem<Refund>(Constants.Purchase.Objects.Refund.Guid, false);

            refund.SetPropertyValue("PurchaseDocument_Company_ID", command.Document.CompanyId);
            refund.SetPropertyValue("PurchaseDocument_CompanySite_ID", command.Document.CompanySiteId);
            refund.SetPropertyValue("PurchaseDocument_Account_ID", command.Document.AccountId);
            refund.SetPropertyValue("PurchaseDocument_AccountContact_ID", command.Document.AccountContactId);
            refund.SetPropertyValue("PurchaseDocument_Project_ID", command.Document.ProjectId);
            refund.SetPropertyValue("PurchaseDocument_Currency_ID", command.Document.CurrencyId);
            // The account-statement flag is taken from the processing context.
            refund.CreatedFromAccountStatement = context.IsProcessingAccountStatement;
            refund.SetPropertyValue("PurchaseDocument_BankAccount_ID", command.Document.BankAccountId);
            // A financial account id of 0 counts as not given, so the property is left untouched.
            if (command.Document.FinancialAccountId != 0L)
                refund.SetPropertyValue("PurchaseDocument_FinancialAccount_ID", command.Document.FinancialAccountId);
            refund.SetPropertyValue("PurchaseDocument_RelationGuid", command.Document.RelationGuid);
            refund.SetPropertyValue("PurchaseDocument_DebtorRelationGuid", command.Document.DebtorRelationGuid);
            refund.SetPropertyManagedValue("PurchaseDocument_AmountTotal", command.Document.Amount);
            refund.SetPropertyValue("PurchaseDocument_Personnel_ID", command.Document.PersonnelId);
            refund.SetPropertyValue("PurchaseDocument_Date", command.Document.DocumentDate);
            // A currency rate of 0 counts as absent. Any other rate is assigned directly to the
            // property's Value.
            if (command.Document.CurrencyRate != 0)
            {
                refund.Properties["PurchaseDocument_Input_CurrencyRate"].Value = command.Document.CurrencyRate;
            }
            // The bank-account rate is applied only when non-zero, through
            // AssignBankAccountCurrencyRate.
            if (command.Document.BankAccountCurrencyRate != 0)
            {
                refund.AssignBankAccountCurrencyRate(command.Document.BankAccountCurrencyRate);
            }
            refund.SetPropertyManagedValue("PurchaseDocument_Language_Dimension_ID", command.Document.LanguageId);

            // Both status dimensions are set to released before saving.
            refund.SetPropertyValue("PurchaseDocument_Status_Dimension_Id", Constants.Purchase.Dimensions.DocumentStatusReleased.Id);
            refund.SetPropertyValue("PurchaseDocument_Edit_Status_Dimension_ID", Constants.Purchase.Dimensions.EditStatusReleased.Id);

             
            // The refund is saved into the context's shared DbScript rather than on its own.
            refund.SaveAndCloseToDBScript(context.DbScript, false);

            // The refund's UniqueId is written back so the caller can tell which document was
            // created.
            command.Document.SetUniqueId(refund.UniqueId);
        }
    }
}
