/*
 * Creates a refund sales document from the values carried in command.Document and hands it to the
 * shared context.DbScript for saving. It then writes the new item's UniqueId back onto
 * command.Document, so a caller can read the refund's identity from the command once Handle
 * returns. Optional inputs use zero to mean "not given": a zero financial account, currency rate
 * or bank account rate leaves that property as the new item set it. The document is always created
 * with the debtor document status and the released edit status.
 */
using OblaTec.BusinessSuite.Financials.Debtors;
using OblaTec.BW2Browser;
using Nortavex.Business.Finance.Processing.Commands;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class CreateDebtorRefundCommandHandler : CommandHandlerBase<CreateDebtorRefundCommand>
    {
        public CreateDebtorRefundCommandHandler(Portal portal) : base(portal)
        {
        }

        public override void Handle(CreateDebtorRefundCommand command, ProcessingContext context)
        {
            if (command == null)
            {
                throw new global::System.ArgumentNullException(nameof(command));
            }

            // The typed Refund wrapper gives access to CreatedFromAccountStatement and
            // AssignBankAccountCurrencyRate as well as the raw Properties bag.
            var biDocument = Portal.CreateTypedItem<Refund>(Constants.Sales.Objects.Refund.Guid);
            biDocument.Properties["SalesDocument_Company_ID"].Value = command.Document.CompanyId;
            biDocument.Properties["SalesDocument_CompanySite_ID"].Value = command.Document.CompanySiteId;
            biDocument.Properties["SalesDocument_Account_ID"].Value = command.Document.AccountId;
            biDocument.Properties["SalesDocument_AccountContact_ID"].Value = command.Document.AccountContactId;
            biDocument.Properties["SalesDocument_Project_ID"].Value = command.Document.ProjectId;
            biDocument.Properties["SalesDocument_Currency_ID"].Value = command.Document.CurrencyId;
            // Marks the refund according to whether the current processing run is handling an
            // account statement.
            biDocument.CreatedFromAccountStatement = context.IsProcessingAccountStatement;
            biDocument.Properties["SalesDocument_BankAccount_ID"].Value = command.Document.BankAccountId;
            // A FinancialAccountId of 0 is treated as absent, so the property keeps whatever value
            // the new item starts with.
            if (command.Document.FinancialAccountId != 0L)
            {
                biDocument.Properties["SalesDocument_FinancialAccount_ID"].Value = command.Document.FinancialAccountId;
            }
            biDocument.Properties["SalesDocument_RelationGuid"].Value = command.Document.RelationGuid;
            biDocument.Properties["SalesDocument_DebtorRelationGuid"].Value = command.Document.DebtorRelationGuid;
            biDocument.Properties["SalesDocument_AmountTotal"].ManagedValue = command.Document.Amount;

            biDocument.Properties["SalesDocument_Personnel_ID"].Value = command.Document.PersonnelId;
            
            biDocument.Properties["SalesDocument_Date"].Value = command.Document.DocumentDate;

            // A zero rate is skipped rather than written. For example, 0m leaves the input rate
            // untouched, while 1.08m is stored as given.
            if (command.Document.CurrencyRate != decimal.Zero)
            {
                biDocument.Properties["SalesDocument_Input_CurrencyRate"].Value = command.Document.CurrencyRate;
            }
            // As with the document rate, a zero bank account rate means none was supplied, and the
            // assignment method is not called.
            if (command.Document.BankAccountCurrencyRate != decimal.Zero)
            {
                biDocument.AssignBankAccountCurrencyRate(
                    command.Document.BankAccountCurrencyRate);
            }
            biDocument.Properties["SalesDocument_Status_Dimension_Id"].Value = Constants.Sales.Dimensions.DocumentStatusDebtor.Id; 
            biDocument.Properties["SalesDocument_Edit_Status_Dimension_ID"].Value = Constants.Sales.Dimensions.EditStatusReleased.Id; 

            biDocument.SaveAndCloseToDBScript(context.DbScript);

            // The identity is only available after the save call above, so this must stay last.
            command.Document.SetUniqueId(biDocument.UniqueId);
        }
    }
}
