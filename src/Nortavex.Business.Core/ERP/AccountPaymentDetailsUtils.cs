using System;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Business.Finance.Messages.Utils;

namespace Nortavex.Business.Erp
{
    /// <summary>
    /// Rules of a document's payment detail: its charging rule (who bears the bank charges), its
    /// payment reason and the SEPA countries.
    /// </summary>
    public static class AccountPaymentDetailsUtils
    {
        /// <summary>
        /// The bank account's payment file type (a dimension id); 0 when none is set.
        /// </summary>
        public static long GetBankAccountPaymentFileType(Portal portal, long bankAccountId)
        {
            return bankAccountId == 0 ? 0 : portal.Cache.GetItemID(bankAccountId, "[{BankAccount_PaymentFile_Type_Dimension_ID}]");
        }

        /// <summary>
        /// Only bank transfers to an account (IBAN and foreign) carry a charging rule, and only in
        /// ISO 20022 payment files (a bank account with no file type set counts as one). A foreign
        /// payment must name the rule; an IBAN payment must name it when the creditor's IBAN lies
        /// in another country than the bank account's, else it may.
        /// </summary>
        public static ChargingRulePropertyValueState GetChargingRulePropertyState(Portal portal, long bankAccountId, long paymentDetailBoid, string accountNumber)
        {
            if (paymentDetailBoid != Constants.Finance.Objects.PaymentDetailIban.Id && paymentDetailBoid != Constants.Finance.Objects.PaymentDetailForeign.Id)
            {
                return ChargingRulePropertyValueState.NotAllowed;
            }

            var paymentFileType = GetBankAccountPaymentFileType(portal, bankAccountId);
            if (paymentFileType != 0 && paymentFileType != Constants.Finance.Dimensions.PaymentFileTypeIso20022.Id)
            {
                return ChargingRulePropertyValueState.NotAllowed;
            }

            if (paymentDetailBoid == Constants.Finance.Objects.PaymentDetailForeign.Id)
            {
                return ChargingRulePropertyValueState.Mandatory;
            }

            var creditorCountry = CountryCode(accountNumber);
            var debtorCountry = bankAccountId == 0 ? string.Empty : CountryCode(portal.Cache.GetItemText(bankAccountId, "[{BankAccount_IBAN}]"));
            return creditorCountry.Length > 0 && debtorCountry.Length > 0 && creditorCountry != debtorCountry
                ? ChargingRulePropertyValueState.Mandatory
                : ChargingRulePropertyValueState.Optional;
        }

        /// <summary>
        /// Where a rule is not allowed, the property is cleared and locked; otherwise it is open,
        /// required when mandatory, and an empty one takes the default rule.
        /// </summary>
        public static void ResetChargingRule(ChargingRulePropertyValueState state, BusinessProperty chargingRuleProperty, long defaultChargingRuleId)
        {
            if (chargingRuleProperty == null)
            {
                return;
            }

            if (state == ChargingRulePropertyValueState.NotAllowed)
            {
                chargingRuleProperty.Value = null;
                chargingRuleProperty.ReadOnly = true;
                chargingRuleProperty.RequiresValue = false;
                return;
            }

            chargingRuleProperty.ReadOnly = false;
            chargingRuleProperty.RequiresValue = state == ChargingRulePropertyValueState.Mandatory;
            if (chargingRuleProperty.IsEmpty && defaultChargingRuleId != 0)
            {
                chargingRuleProperty.Value = defaultChargingRuleId;
            }
        }

        /// <summary>
        /// Bank transfers to an account (IBAN, SEPA, foreign) carry a free-text payment reason;
        /// slips, QR bills, cash and cards do not.
        /// </summary>
        public static bool PaymentReasonAllowed(long paymentDetailBoid)
        {
            return paymentDetailBoid == Constants.Finance.Objects.PaymentDetailIban.Id
                   || paymentDetailBoid == Constants.Finance.Objects.PaymentDetailSepa.Id
                   || paymentDetailBoid == Constants.Finance.Objects.PaymentDetailForeign.Id;
        }

        /// <summary>
        /// A SEPA payment needs a creditor IBAN of a SEPA country, paid from a company site in a
        /// SEPA country (a site without a country is not checked).
        /// </summary>
        public static void AssertSepaCountryCode(Portal portal, string accountNumber, long companySiteId)
        {
            if (IbanUtils.GetIbanCountryCodes(accountNumber).Length == 0)
            {
                throw new LocalizableException("SepaWrongIban");
            }

            var countryId = companySiteId == 0 ? 0 : portal.Cache.GetItemID(companySiteId, "[{CompanySite_Country_Dimension_ID}]");
            var siteCountry = countryId == 0 ? string.Empty : portal.Cache.GetItemTextShort(countryId);
            if (siteCountry.Length > 0 && !IsSepaCountry(siteCountry))
            {
                throw new LocalizableException("SepaWrongCompanySiteCountry", "The company site does not lie in a SEPA country.");
            }
        }

        private static bool IsSepaCountry(string countryCode)
        {
            return IbanUtils.GetIbanCountryCodes(countryCode).Length > 0
                   || new[] { "FR", "FI", "GB" }.Any(code => IbanUtils.GetIbanCountryCodes(code).Contains(countryCode, StringComparer.OrdinalIgnoreCase));
        }

        private static string CountryCode(string iban)
        {
            var text = (iban ?? string.Empty).Replace(" ", string.Empty);
            return text.Length < 2 ? string.Empty : text.Substring(0, 2).ToUpperInvariant();
        }
    }
}
