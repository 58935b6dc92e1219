/*
 * Implements a general ledger validation step that compares bank account balances entered by the
 * user with balances calculated for a company and date range. ExecuteStep first opens the entry
 * dialog through GetValidationData. HasDifferentBalance then fills a calculated column on the
 * returned table and compares each row. The step reports Ok with a success message when every row
 * matches and Error otherwise, and in both cases ShowDetails opens a grid over the same annotated
 * table. Cancelling the dialog ends the step with a BW2CancelledException instead of a result.
 */
using System;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using static Nortavex.Business.Constants.Finance.Objects;
using Nortavex.Business.Finance.GeneralLedger;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public class BankAccountBalanceAmountValidator : IGeneralLedgerValidationStep
    {
        /// <summary>
        /// Added to the dialog's table after it returns, so the details grid can show the entered
        /// and calculated amounts side by side.
        /// </summary>
        public const string CalculatedBalanceAmountColumnName = "Runtime_FinancialAccount_BalanceAmount";

        private readonly OblaTec.BW2Browser.Portal portal;

        public BankAccountBalanceAmountValidator(OblaTec.BW2Browser.Portal portal)
        {
            this.portal = portal;
        }

        public long Id => 3;

        public string StepCaptionTranslationKey => "BankAccountBalanceAmountValidatorStepKey";

        public string DescriptionTranslationKey => "BankAccountBalanceAmountsValidatior";

        public GeneralLedgerValidationStepResult ExecuteStep(long companyId, long chartOfAccountsId, DateTime start, DateTime end, BusinessItem parentBI)
        {
            var validationData = GetValidationData(parentBI, chartOfAccountsId);

            // A true result here means no row differed, so this branch gives the Ok status.
            if (HasDifferentBalance(validationData, companyId, start, end))
            {
                return new GeneralLedgerValidationStepResult
                {
                    Message = OblaTec.BW2Browser.LocalizableMessageTranslator.Translate(GetSuccessMessage()),
                    Status = GeneralLedgerValidationStepStatus.Ok,
                    ShowDetails = () => ShowDetails(validationData, parentBI)
                };
            }

            return new GeneralLedgerValidationStepResult
            {
                Message = OblaTec.BW2Browser.LocalizableMessageTranslator.Translate(GetErrorMessage()),
                Status = GeneralLedgerValidationStepStatus.Error,
                ShowDetails = () => ShowDetails(validationData, parentBI)
            };
        }

        /// <summary>
        /// Blocks on a modal dialog that is pre-set with the chart of accounts id. A null table
        /// from the dialog means the user cancelled.
        /// </summary>
        private Table GetValidationData(BusinessItem parentBI, long chartOfAccountsId)
        {
            var item = (AmountsOfFinancialAccounts)parentBI.CreateItem(ConfigureBalanceAmountsOfFinancialAccounts.Guid);
            item.Properties[AmountsOfFinancialAccounts.ChartOfAccountsIdPropertyName].Value = chartOfAccountsId;
            item.ShowDialog();
            var validationData = item.GetValidationData();

            if (validationData == null)
            {
                throw new BW2CancelledException("User cancelled action", null);
            }
            else
            {
                validationData.Columns.Add(CalculatedBalanceAmountColumnName, DataTypeEnum.tDecimal);
                return validationData;
            }
        }

        /// <summary>
        /// Returns true only when every row's entered amount equals the calculated one, and an
        /// empty table also yields true. The loop keeps going after a mismatch so every row gets
        /// its calculated amount for the details view. Example: entered 100 and 50 against
        /// calculated 100 and 40 gives false.
        /// </summary>
        private bool HasDifferentBalance(Table validationData, long companyId, DateTime start, DateTime end)
        {
            bool isError = true;
            var service = ContainerFactory.GetItem<IFinancialAccountBalanceCalculationService>();

            for (int i = 0; i < validationData.RowCount; i++)
            {
                decimal calculatedAmount = service.GetFinancialAccountBalanceFAC(
                    companyId,
                    validationData.GetValueAsInt64(i, "FinancialAccount_ID"),
                    start,
                    end);

                if (validationData.GetValueAsDecimal(i, AmountsOfFinancialAccounts.ValidationBalanceAmountPropertyKey) != calculatedAmount)
                {
                    isError = false;
                }

                // Writes by the index of the column added in GetValidationData, so this depends on
                // that column already being present.
                validationData.SetValue(i, validationData.Columns.get_Column(CalculatedBalanceAmountColumnName).Index, calculatedAmount);
            }

            return isError;
        }

        private LocalizableMessage GetSuccessMessage()
        {
            var message = "The amount of bank account balances is the same";
            return new LocalizableMessage("SuccessBankAccountBalanceAmountsValidation", message);
        }

        private LocalizableMessage GetErrorMessage()
        {
            var message = "The result of comparing the amount of the balance on the bank account with the amount written manually is different";
            return new LocalizableMessage("ErrorBankAccountBalanceAmountsValidation", message);
        }

        private void ShowDetails(Table validationData, BusinessItem parentBI)
        {
            var item = parentBI.CreateTypedItem<ValidationResultGridView>(DifferenceBalanceAmountsOfFinancialAccounts.Guid);
            item.Details = validationData;
            item.Show();
        }

        /// <summary>
        /// Every date range qualifies, so this step always applies.
        /// </summary>
        public bool IsApplicable(DateTime start, DateTime end)
        {
            return true;
        }
    }
}
