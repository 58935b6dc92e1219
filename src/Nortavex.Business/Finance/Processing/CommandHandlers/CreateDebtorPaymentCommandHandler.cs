/*
 * Turns a debtor payment command into a sales Payment item. Values are written through the item's
 * Properties indexer, using Value or ManagedValue, instead of the SetProperty helpers. The
 * financial account and both currency rates are copied only when non-zero. The document status is
 * set to the debtor status rather than released, while the edit status is released. No language or
 * payment order is set. The item is saved through context.DbScript, and its UniqueId is written
 * back onto command.Document.
 */
using System;

using OblaTec.BusinessSuite.Financials.Debtors;
using OblaTec.BW2Browser;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class CreateDebtorPaymentCommandHandler : Processing.CommandHandlers.CommandHandlerBase<Commands.CreateDebtorPaymentCommand>
    {

        public CreateDebtorPaymentCommandHandler(Portal portal) : base(portal)
        {
        }

        public override void Handle(Commands.CreateDebtorPaymentCommand command, ProcessingContext context)
        {
            if (command == null)
                throw new ArgumentNullException("command");

            var payment = Portal.CreateTypedItem<Payment>(Constants.Sales.Objects.Payment.Guid, false);

            payment.Properties["SalesDocument_Company_ID"].Value = command.Document.CompanyId;
            payment.Properties["SalesDocument_CompanySite_ID"].Value = command.Document.CompanySiteId;
            payment.Properties["SalesDocument_Account_ID"].Value = command.Document.AccountId;
            payment.Properties["SalesDocument_AccountContact_ID"].Value = command.Document.AccountContactId;
            payment.Properties["SalesDocument_Currency_ID"].Value = command.Document.CurrencyId;
            payment.Properties["SalesDocument_Project_ID"].Value = command.Document.ProjectId;
            // The account-statement flag comes from the processing context.
            payment.CreatedFromAccountStatement = context.IsProcessingAccountStatement;
            // Bank account and total amount go through ManagedValue, while the other fields use
            // Value.
            payment.Properties["SalesDocument_BankAccount_ID"].ManagedValue = command.Document.BankAccountId;
            // A financial account id of 0 counts as not given and leaves the property unchanged.
            if (command.Document.FinancialAccountId != 0L)
                payment.Properties["SalesDocument_FinancialAccount_ID"].Value = command.Document.FinancialAccountId;
            payment.Properties["SalesDocument_RelationGuid"].Value = command.Document.RelationGuid;
            payment.Properties["SalesDocument_DebtorRelationGuid"].Value = command.Document.DebtorRelationGuid;
            payment.Properties["SalesDocument_AmountTotal"].ManagedValue = command.Document.Amount;
            payment.Properties["SalesDocument_Personnel_ID"].Value = command.Document.PersonnelId;
            payment.Properties["SalesDocument_Date"].Value = command.Document.DocumentDate;
            // A currency rate of 0 counts as absent. Otherwise it is written to the input
            // currency-rate property.
            if (command.Document.CurrencyRate != 0)
            {
                payment.Properties["SalesDocument_Input_CurrencyRate"].Value = command.Document.CurrencyRate;
            }
            // The bank-account rate is applied only when non-zero.
            if (command.Document.BankAccountCurrencyRate != 0)
            {
                payment.AssignBankAccountCurrencyRate(command.Document.BankAccountCurrencyRate);
            }
            // The document status uses the debtor status constant, not a released one, while the
            // edit status is released.
            payment.Properties["SalesDocument_Status_Dimension_Id"].Value = Constants.Sales.Dimensions.DocumentStatusDebtor.Id;
            payment.Properties["SalesDocument_Edit_Status_Dimension_ID"].Value = Constants.Sales.Dimensions.EditStatusReleased.Id;


            // The save is added to the context's DbScript, shared with the rest of the processing
            // run.
            payment.SaveAndCloseToDBScript(context.DbScript, false);

            // The new payment's UniqueId is copied onto the command's document so the caller can
            // tell which item was created.
            command.Document.SetUniqueId(payment.UniqueId);
        }
    }
}
