/*
 * Creates and releases a single financial document that has one debit side and one credit side,
 * built from the command. Both sides are filled by the same helper using the "Runtime_Debit_" and
 * "Runtime_Credit_" property prefixes. At most one tax code is applied, and the debit side wins
 * when both sides carry one. Unlike the handlers that write into context.DbScript, this one saves
 * directly with SaveReleased. The finally block closes the item whether the save succeeds or
 * throws. The new item's UniqueId is copied onto the command after a successful save.
 */
using OblaTec.BusinessSuite.Financials.Debtors;
using OblaTec.BusinessSuite.Financials.Documents;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Global;
using Nortavex.Business.Finance.Processing.Commands;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class CreateSingleFinancialDocumentCommandHandler : CommandHandlerBase<CreateSingleFinancialDocumentCommand>
    {

        public CreateSingleFinancialDocumentCommandHandler(Portal portal) : base(portal) { }

        public override void Handle(CreateSingleFinancialDocumentCommand command, ProcessingContext context)
        {
            var biFinancialDocument = (SingleDocument)Portal.CreateItem(Constants.Finance.Objects.SingleDocument.Guid);
            try
            {
                biFinancialDocument.Properties["FinancialDocument_Company_ID"].Value = command.CompanyId;
                biFinancialDocument.Properties["FinancialDocument_CompanySite_ID"].Value = command.CompanySiteId;
                
                biFinancialDocument.Properties["FinancialDocument_Date"].Value = command.DocumentDate;

                ItemDateToProperties(biFinancialDocument, command.DebitDocumentItemData, "Runtime_Debit_");
                ItemDateToProperties(biFinancialDocument, command.CreditDocumentItemData, "Runtime_Credit_");

                // A tax code of 0 on both sides means no tax, and the runtime tax properties are
                // then left unset.
                if (command.DebitDocumentItemData.TaxcodeId != 0 || command.CreditDocumentItemData.TaxcodeId != 0)
                {
                    long taxcodeId = 0;
                    long accountingSideId = 0;
                    
                    // The debit side takes precedence. With debit 5 and credit 9, tax code 5 is
                    // used with the debit accounting side, and the credit code is ignored. With
                    // debit 0 and credit 17, tax code 17 is used with the credit side.
                    if(command.DebitDocumentItemData.TaxcodeId != 0)
                    {
                        taxcodeId = command.DebitDocumentItemData.TaxcodeId;
                        accountingSideId = Constants.Finance.Dimensions.AccountingSideDebit.Id;
                    }
                    else
                    {
                        taxcodeId = command.CreditDocumentItemData.TaxcodeId;
                        accountingSideId = Constants.Finance.Dimensions.AccountingSideCredit.Id;
                    }

                    biFinancialDocument.Properties["Runtime_Taxcode_ID"].Value = taxcodeId;
                    biFinancialDocument.Properties["Runtime_Tax_AccountingSide_ID"].Value = accountingSideId;
                }
                
                biFinancialDocument.Properties["Runtime_Currency_ID"].Value = command.CurrencyId;
                // A zero currency rate is not written, so the document keeps its own rate in that
                // case.
                if (command.CurrencyRate != decimal.Zero)
                {
                    biFinancialDocument.Properties["Runtime_Input_CurrencyRate"].Value = command.CurrencyRate;
                }
                biFinancialDocument.Properties["Runtime_AmountDisplay"].Value = command.Amount;

                biFinancialDocument.Properties["FinancialDocument_Text"].Value = command.Text;

                // Saved in the released state directly; nothing here goes through
                // context.DbScript.
                biFinancialDocument.SaveReleased();

                // Only reached when SaveReleased did not throw, so the command never receives an
                // identity for an unsaved document.
                command.SetUniqueId(biFinancialDocument.UniqueId);
            }
            finally
            {
                // Runs even if a property assignment or the save throws, so the item created above
                // is closed whenever it is still open.
                BusinessItem.CloseItemIfOpen(biFinancialDocument);
            }
        }

        /// <summary>
        /// Copies six dimension and account fields onto the document under the given prefix. For
        /// example, "Runtime_Debit_" + "Project_ID" gives "Runtime_Debit_Project_ID". Every field
        /// is written unconditionally, including zero values.
        /// </summary>
        private void ItemDateToProperties(BusinessItem biFinancialDocument, FinancialDocumentItemData itemData, string prefix)
        {
            biFinancialDocument.Properties[prefix + "BusinessUnit_Dimension_ID"].Value = itemData.BusinessUnitId;
            biFinancialDocument.Properties[prefix + "CostUnit_ID"].Value = itemData.CostUnitId;
            biFinancialDocument.Properties[prefix + "FinancialAccount_ID"].Value = itemData.FinancialAccountId;
            biFinancialDocument.Properties[prefix + "Personnel_ID"].Value = itemData.PersonnelId;
            biFinancialDocument.Properties[prefix + "ProfitCenter_Dimension_ID"].Value = itemData.ProfitCenterId;
            biFinancialDocument.Properties[prefix + "Project_ID"].Value = itemData.ProjectId;
        }
    }
}
