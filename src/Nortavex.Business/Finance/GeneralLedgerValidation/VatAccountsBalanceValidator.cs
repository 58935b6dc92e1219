/*
 * Runs the shared zero-balance check over accounts whose FinancialAccountClassification_VATAccount
 * flag is 1, reporting as step 4 with VAT-specific keys and messages.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Global;
using static Nortavex.Business.Constants.Finance;

namespace Nortavex.Business.Finance.GeneralLedgerValidation
{
    public class VatAccountsBalanceValidator : FinancialAccountsBalanceValidatorBase
    {
        public VatAccountsBalanceValidator(Portal portal) : base(portal) { }

        protected override long GetId() => 4;

        protected override string GetStepCaption() => "VatAccountsBalanceValidatorStepKey";

        protected override string GetDescriptionTranslationKey() => "VatAccountsBalanceValidator";

        /// <summary>
        /// The message has no placeholders; the offending accounts appear only in the details grid.
        /// </summary>
        protected override LocalizableMessage GetErrorMessage()
        {
            string defaultMessage = "There are VAT accounts with non zero balance.";
            return new LocalizableMessage("ErrorVatAccountsBalanceValidation", defaultMessage);
        }

        protected override LocalizableMessage GetSuccessMessage()
        {
            string defaultMessage = "All VAT accounts has zero balance.";
            return new LocalizableMessage("SuccessVatAccountsBalanceValidation", defaultMessage);
        }

        /// <summary>
        /// Used unquoted in the classification query's WHERE clause, so it must match a column of
        /// the classifications table exactly.
        /// </summary>
        protected override string GetAccountTypeProperty() => "FinancialAccountClassification_VATAccount";

        protected override string GetResultFormCaptionKey() => "VATAccountBalance";
    }
}
