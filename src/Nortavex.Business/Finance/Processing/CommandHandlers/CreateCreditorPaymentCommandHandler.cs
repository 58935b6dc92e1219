/*
 * Turns a creditor payment command into a purchase Payment item, created by its object GUID.
 * Company, site, account, contact, project, currency, bank account, relation guids, amount,
 * personnel and date are copied from command.Document. The financial account and both currency
 * rates are copied only when non-zero, and the payment order id comes from the command itself. The
 * item is marked released in both status dimensions and saved through the context's DbScript. Its
 * UniqueId is then written back onto command.Document.
 */
using System;
using OblaTec.BusinessSuite.Purchase.Documents;
using OblaTec.BW2Browser;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class CreateCreditorPaymentCommandHandler : Processing.CommandHandlers.CommandHandlerBase<Commands.CreateCreditorPaymentCommand>
    {
        
        public CreateCreditorPaymentCommandHandler(Portal portal) : base(portal)
        {
        }

        public override void Handle(Commands.CreateCreditorPaymentCommand command, ProcessingContext context)
        {
            if (command == null)
                throw new ArgumentNullException("command");

            var payment = Portal.CreateTypedItem<Payment>(Constants.Purchase.Objects.Payment.Guid, false);

            payment.SetPropertyValue("PurchaseDocument_Company_ID", command.Document.CompanyId);
            payment.SetPropertyValue("PurchaseDocument_CompanySite_ID", command.Document.CompanySiteId);
            payment.SetPropertyValue("PurchaseDocument_Account_ID", command.Document.AccountId);
            payment.SetPropertyValue("PurchaseDocument_AccountContact_ID", command.Document.AccountContactId);
            payment.SetPropertyValue("PurchaseDocument_Project_ID", command.Document.ProjectId);
            payment.SetPropertyValue("PurchaseDocument_Currency_ID", command.Document.CurrencyId);
            // The account-statement flag comes from the processing context, not from the command.
            payment.CreatedFromAccountStatement = context.IsProcessingAccountStatement;
            payment.SetPropertyManagedValue("PurchaseDocument_BankAccount_ID", command.Document.BankAccountId);
            // A financial account id of 0 counts as not given, so the property keeps the value the
            // new item was created with.
            if(command.Document.FinancialAccountId != 0L)
                payment.SetPropertyValue("PurchaseDocument_FinancialAccount_ID", command.Document.FinancialAccountId);
            payment.SetPropertyValue("PurchaseDocument_RelationGuid", command.Document.RelationGuid);
            payment.SetPropertyValue("PurchaseDocument_DebtorRelationGuid", command.Document.DebtorRelationGuid);
            payment.SetPropertyManagedValue("PurchaseDocument_AmountTotal", command.Document.Amount);
            payment.SetPropertyValue("PurchaseDocument_Personnel_ID", command.Document.PersonnelId);
            payment.SetPropertyValue("PurchaseDocument_Date", command.Document.DocumentDate);
            // A rate of 0 means no rate was supplied. Otherwise the rate is written straight to
            // the property's Value rather than through SetPropertyValue.
            if (command.Document.CurrencyRate != 0)
            {
                payment.Properties["PurchaseDocument_Input_CurrencyRate"].Value = command.Document.CurrencyRate;
            }
            // A zero bank-account rate is likewise skipped. A non-zero one goes through
            // AssignBankAccountCurrencyRate.
            if (command.Document.BankAccountCurrencyRate != 0)
            {
                payment.AssignBankAccountCurrencyRate(command.Document.BankAccountCurrencyRate);
            }
            // This is the only value taken from the command rather than from command.Document.
            payment.SetPropertyManagedValue("PurchaseDocument_PaymentOrder_ID", command.PaymentOrderId);
            payment.SetPropertyManagedValue("PurchaseDocument_Language_Dimension_ID", command.Document.LanguageId);

            // Document status and edit status are both set to released before the save.
            payment.SetPropertyValue("PurchaseDocument_Status_Dimension_Id", Constants.Purchase.Dimensions.DocumentStatusReleased.Id);
            payment.SetPropertyValue("PurchaseDocument_Edit_Status_Dimension_ID", Constants.Purchase.Dimensions.EditStatusReleased.Id);

             
            // The save goes into context.DbScript, so it becomes part of the script shared by the
            // whole processing run.
            payment.SaveAndCloseToDBScript(context.DbScript, false);

            // Copies the new payment's UniqueId back onto the command's document, so the caller
            // can see which item was created.
            command.Document.SetUniqueId(payment.UniqueId);
        }
    }
}
