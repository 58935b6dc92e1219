/*
 * Configures a system-accounts balance check on top of FinancialAccountsBalanceValidatorBase. It
 * supplies step Id 8, translation keys, success and error messages, the account classification
 * property name, and the result form caption key.
 */
using OblaTec.BW2Browser;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public class SystemAccountsBalanceValidator : FinancialAccountsBalanceValidatorBase
    {
        public SystemAccountsBalanceValidator(Portal portal) : base(portal)
        {
        }

        protected override long GetId()
        {
            return 8;
        }

        protected override string GetStepCaption()
        {
            return "SystemAccountsBalanceValidatorStepKey";
        }

        protected override string GetDescriptionTranslationKey()
        {
            return "SystemAccountsBalanceValidator";
        }

        protected override LocalizableMessage GetErrorMessage()
        {
            string message = "There are System accounts with non zero balance.";
            return new LocalizableMessage("ErrorSystemAccountsBalanceValidation", message);
        }

        protected override LocalizableMessage GetSuccessMessage()
        {
            string message = "All System accounts has zero balance.";
            return new LocalizableMessage("SuccessSystemAccountsBalanceValidation", message);
        }

        protected override string GetAccountTypeProperty()
        {
            // The messages state that accounts with this classification are expected to hold zero
            // balance.
            return "FinancialAccountClassification_SystemAccount";
        }

        protected override string GetResultFormCaptionKey()
        {
            return "SystemAccountBalance";
        }
    }
}
