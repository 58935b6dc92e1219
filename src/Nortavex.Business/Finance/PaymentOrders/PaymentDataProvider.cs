/*
 * Builds a PaymentInstructionDocument from released purchase or sales documents for a payment run.
 * The two concrete providers only set the prefix ("Purchase" or "Sales"). The base class splices
 * that prefix into one SQL query that joins the document with its account, bank account, payment
 * detail, currency, payment condition, bank, company and the company's account. Each returned row
 * becomes one line: payment date and amount come from the caller's dictionary, and everything else
 * comes from the row. Lookup IDs are mapped to enums, and an unknown ID throws. The final step
 * counts earlier payment-order files for the bank account and date.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using OblaTec.BW2Browser;
using static Nortavex.Business.Constants.Finance;
using Nortavex.Business.Finance.Messages;
using Nortavex.Utils;
using Nortavex.Business.Common;
using Nortavex.Business.Erp;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation;

namespace Nortavex.Business.Finance.PaymentOrders
{
    public class CreditorPaymentDataProvider : PaymentDataProvider, ICreditorPaymentDataProvider
    {
        public CreditorPaymentDataProvider(Portal portal) : base(portal)
        {
            m_prefix = "Purchase";
        }
    }

    public class DebtorPaymentDataProvider : PaymentDataProvider, IDebtorPaymentDataProvider
    {
        public DebtorPaymentDataProvider(Portal portal) : base(portal)
        {
            m_prefix = "Sales";
        }
    }

    public abstract class PaymentDataProvider : IPaymentDataProvider
    {
        /// <summary>
        /// Set only by the subclass constructors. It selects both the table and the column names,
        /// so "Sales" reads terpSalesDocuments and columns such as SalesDocument_ID.
        /// </summary>
        protected string m_prefix;
        private readonly Portal portal;
        /// <summary>
        /// Resolved from the container when the provider is constructed; it is used only to decide
        /// whether the creditor account number is kept as an IBAN.
        /// </summary>
        private readonly IProxyIbanValidator ibanValidator = ContainerFactory.GetItem<IProxyIbanValidator>();

        public PaymentDataProvider(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Prefixed columns come from the document table. The aliases let terpAccounts be joined
        /// twice, as CreditorAccount and DebtorAccount, and still be read back under distinct
        /// names.
        /// </summary>
        private string[] GetDataFields(string prefix)
        {
            return new[]
            {
                prefix + "Document_AmountTotal",
                prefix + "Document_ID",
                prefix + "Document_BOID",
                prefix + "Document_PaymentReason",
                prefix + "Document_Number",
                prefix + "Document_Date",
                prefix + "Document_PaymentChargingRule_Dimension_ID",
                prefix + "Document_ElectronicPaymentCode",
                prefix + "Document_Language_Dimension_ID",
                "AccountPaymentDetail_PaymentMethod_ID",
                "AccountPaymentDetail_AccountNumber",
                "AccountPaymentDetail_BankIdentifierCode",
                "AccountPaymentDetail_Key",
                "AccountPaymentDetail_PersonalDelivery",
                "AccountPaymentDetail_BOID",
                "Currency_Code",
                "Bank_ClearingNumber",
                "Bank_IdentifierCode",
                "Bank_Country_Dimension_ID",
                "Bank_PostalCode",
                "Bank_Name",
                "Bank_Street",
                "Bank_City",
                "Bank_HouseNumber",
                "BankAccount_ID",
                "BankAccount_BankIdentifierCode",
                "BankAccount_Number",
                "BankAccount_IBAN",
                "CreditorAccount.Account_LastName As CreditorAccount_LastName",
                "CreditorAccount.Account_FirstName As CreditorAccount_FirstName",
                "CreditorAccount.Account_Country_Dimension_ID As CreditorAccount_Country_Dimension_ID",
                "CreditorAccount.Account_Street As CreditorAccount_Street",
                "CreditorAccount.Account_HouseNumber As CreditorAccount_HouseNumber",
                "CreditorAccount.Account_PostalCode As CreditorAccount_PostalCode",
                "CreditorAccount.Account_POBox As CreditorAccount_POBox",
                "CreditorAccount.Account_POBox_PostalCode As CreditorAccount_POBox_PostalCode",
                "CreditorAccount.Account_POBox_City As CreditorAccount_POBox_City",
                "CreditorAccount.Account_City As CreditorAccount_City",
                "DebtorAccount.Account_LastName As DebtorAccount_LastName",
                "DebtorAccount.Account_FirstName As DebtorAccount_FirstName",
                "DebtorAccount.Account_Country_Dimension_ID As DebtorAccount_Country_Dimension_ID",
                "DebtorAccount.Account_Street As DebtorAccount_Street",
                "DebtorAccount.Account_HouseNumber As DebtorAccount_HouseNumber",
                "DebtorAccount.Account_PostalCode As DebtorAccount_PostalCode",
                "DebtorAccount.Account_POBox As DebtorAccount_POBox",
                "DebtorAccount.Account_POBox_PostalCode As DebtorAccount_POBox_PostalCode",
                "DebtorAccount.Account_POBox_City As DebtorAccount_POBox_City",
                "DebtorAccount.Account_City As DebtorAccount_City",
                "PaymentCondition_DiscountPercent"
            };
        }

        /// <summary>
        /// documentData keys are document IDs placed in the IN clause, and its values supply each
        /// line's payment date and amount. Documents that are not in released status return no row,
        /// so they get no line.
        /// </summary>
        public PaymentInstructionDocument GetData(string uniqId, Dictionary<long, PaymentDocumentInfo> documentData)
        {
            string prefixForDb = m_prefix;

            var document = new PaymentInstructionDocument();
            document.MessageUniqueId = uniqId;

            ts.TraceEvent(TraceEventType.Verbose, 0, "Started PrimePaymentDataProvider for prefix={0}, Id={1} and {2} documents", prefixForDb, uniqId, documentData.Count);

            var sb = new StringBuilder();
            sb.Append("SELECT " + string.Join(", ", GetDataFields(prefixForDb)));
            // A discount period of 0 days gives a NULL discount date; otherwise it is the document
            // date plus that many days, e.g. 10 days after the document date. When no payment
            // condition is joined, dateadd gets NULL and also yields NULL.
            sb.Append(", " + prefixForDb + "Document_SkontoDate=CASE WHEN PaymentCondition_DiscountDays=0 THEN NULL ELSE dateadd(d, PaymentCondition_DiscountDays, " + prefixForDb + "Document_Date) END");
            sb.Append(" FROM [terp" + prefixForDb + "Documents]");
            // The creditor is the document's own account. The debtor is the company's account,
            // reached through LEFT JOINs, so debtor columns can be NULL.
            sb.Append(" INNER JOIN [terpAccounts] CreditorAccount ON CreditorAccount.[Account_ID] = [" + prefixForDb + "Document_Account_ID] ");
            sb.Append(" INNER JOIN terpBankAccounts ON " + prefixForDb + "Document_BankAccount_ID=BankAccount_ID");
            sb.Append(" INNER JOIN terpAccountsPaymentDetails ON " + prefixForDb + "Document_AccountPaymentDetail_ID=AccountPaymentDetail_ID");
            sb.Append(" INNER JOIN terpCurrencies ON " + prefixForDb + "Document_Currency_ID=Currency_ID");
            sb.Append(" LEFT JOIN terpPaymentConditions ON " + prefixForDb + "Document_PaymentCondition_ID=PaymentCondition_ID");
            sb.Append(" LEFT JOIN terpBanks ON AccountPaymentDetail_Bank_ID=Bank_ID");
            sb.Append(" LEFT JOIN terpCompanies ON " + prefixForDb + "Document_Company_ID=Company_ID");
            sb.Append(" LEFT JOIN terpAccounts DebtorAccount ON DebtorAccount.Account_ID=Company_Account_ID");
            sb.Append(" LEFT JOIN terpCaptions ON Caption_ID=Bank_Country_Dimension_ID");

            sb.Append(" WHERE " + prefixForDb + "Document_ID IN (" + string.Join(", ", documentData.Keys) + ") ");
            // The released status ID is taken from the Purchase constants and applied to sales
            // documents as well.
            sb.Append(" AND " + prefixForDb + "Document_Edit_Status_Dimension_ID=" + Constants.Purchase.Dimensions.EditStatusReleased.Id );

            var table = this.portal.GetTable(sb.ToString());

            for (int i = 0; i < table.RowCount; i++)
            {
                // The language number is read as the Name text of the document's language
                // dimension, parsed as an integer. The country and bank-country texts below are
                // then fetched in that language.
                long languageDimensionId = Convert.ToInt64(table.GetValue(i, prefixForDb + "Document_Language_Dimension_ID"));
                int languageNumber = Convert.ToInt32(this.portal.Cache.GetItemText(Convert.ToInt32(languageDimensionId), "[{Dimension_Name}]"));
                long documentId = table.GetValueAsInt64(i, prefixForDb + "Document_ID");

                var line = document.CreateLine();

                line.DocumentId = documentId;
                // Sales numbers are converted to Int32 before ToString, so they come out as plain
                // integer text. Purchase numbers are used as stored text.
                if (prefixForDb.Equals("Sales", StringComparison.InvariantCultureIgnoreCase))
                {
                    line.DocumentNumber = Convert.ToInt32(table.GetValue(i, prefixForDb + "Document_Number")).ToString();
                }
                else
                {
                    line.DocumentNumber = table.GetValueAsString(i, prefixForDb + "Document_Number");
                }

                line.DocumentDate = Convert.ToDateTime(table.GetValue(i, prefixForDb + "Document_Date"));

                // Every row's ID came from documentData's keys through the IN clause, so this
                // lookup finds an entry.
                line.ProcessingDate = documentData[documentId].PaymentDate;
                line.PaymentAmount = documentData[documentId].PaymentAmount;

                var paymentMethod = Convert.ToInt64(table.GetValue(i, "AccountPaymentDetail_PaymentMethod_ID"));
                line.PaymentMethod = ConvertToPaymentMethodType(paymentMethod);

                // The post-box fields are read as well, but the line receives only the Effective*
                // values that PostalAddress derives from these fields, plus the country code.
                var debtorAddress = new PostalAddress
                {
                    Street = table.GetValueAsString(i, "DebtorAccount_Street"),
                    HouseNumber = table.GetValueAsString(i, "DebtorAccount_HouseNumber"),
                    City = table.GetValueAsString(i, "DebtorAccount_City"),
                    CountryCode = portal.Cache.GetItemText(languageNumber, Convert.ToInt32(table.GetValue(i, "DebtorAccount_Country_Dimension_ID")), "[{Dimension_Code}]"),
                    PostalCode = table.GetValueAsString(i, "DebtorAccount_PostalCode"),
                    POBox = table.GetValueAsString(i, "DebtorAccount_POBox"),
                    POBoxPostalCode = table.GetValueAsString(i, "DebtorAccount_POBox_PostalCode"),
                    POBoxCity = table.GetValueAsString(i, "DebtorAccount_POBox_City"),
                };

                var creditorAddress = new PostalAddress
                {
                    Street = table.GetValueAsString(i, "CreditorAccount_Street"),
                    HouseNumber = table.GetValueAsString(i, "CreditorAccount_HouseNumber"),
                    City = table.GetValueAsString(i, "CreditorAccount_City"),
                    CountryCode = portal.Cache.GetItemText(languageNumber, Convert.ToInt32(table.GetValue(i, "CreditorAccount_Country_Dimension_ID")), "[{Dimension_Code}]"),
                    PostalCode = table.GetValueAsString(i, "CreditorAccount_PostalCode"),
                    POBox = table.GetValueAsString(i, "CreditorAccount_POBox"),
                    POBoxPostalCode = table.GetValueAsString(i, "CreditorAccount_POBox_PostalCode"),
                    POBoxCity = table.GetValueAsString(i, "CreditorAccount_POBox_City")
                };

                line.DebtorLastName = table.GetValueAsString(i, "DebtorAccount_LastName");
                line.DebtorFirstName = table.GetValueAsString(i, "DebtorAccount_FirstName");
                line.DebtorStreet = debtorAddress.EffectiveStreet;
                line.DebtorHouseNumber = debtorAddress.EffectiveHouseNumber;
                line.DebtorCity = debtorAddress.EffectiveCity;
                line.DebtorPostalCode = debtorAddress.EffectivePostalCode;
                line.DebtorCountry = debtorAddress.CountryCode;

                // The debtor IBAN comes from the company bank account with all spaces removed.
                line.DebtorIban = RemoveSpaces(table.GetValueAsString(i, "BankAccount_IBAN"));
                line.DebtorBic = table.GetValueAsString(i, "BankAccount_BankIdentifierCode");
                // An empty BIC is stored as null, so the line never holds an empty string for it.
                if (line.DebtorBic.IsEmpty())
                {
                    line.DebtorBic = null;
                }

                line.DebtorBankAccountNumber = table.GetValueAsString(i, "BankAccount_Number");
                line.DebtorBankAccountId = table.GetValueAsInt64(i, "BankAccount_Id");
                line.CurrencyCode = table.GetValueAsString(i, "Currency_Code");
                line.CreditorBic = table.GetValueAsString(i, "AccountPaymentDetail_BankIdentifierCode");
                if (line.CreditorBic.IsEmpty())
                {
                    line.CreditorBic = null;
                }

                // The creditor's account number is used as the IBAN candidate. If the validator
                // throws for any reason, including empty input, the IBAN is set to null. The same
                // raw column still fills the postal and bank account numbers below, with its
                // spaces kept.
                line.CreditorIban = RemoveSpaces(table.GetValueAsString(i, "AccountPaymentDetail_AccountNumber"));

                try
                {
                    this.ibanValidator.ValidateIban(line.CreditorIban);
                }
                catch (Exception)
                {
                    line.CreditorIban = null;
                }

                line.CreditorPostalAccountNumber = table.GetValueAsString(i, "AccountPaymentDetail_AccountNumber");
                line.CreditorBankAccountNumber = table.GetValueAsString(i, "AccountPaymentDetail_AccountNumber");
                line.CreditorPersonalDelivery = table.GetValueAsBoolean(i, "AccountPaymentDetail_PersonalDelivery");
                line.CreditorLastName = table.GetValueAsString(i, "CreditorAccount_LastName");
                line.CreditorFirstName = table.GetValueAsString(i, "CreditorAccount_FirstName");

                line.CreditorStreet = creditorAddress.EffectiveStreet;
                line.CreditorHouseNumber = creditorAddress.EffectiveHouseNumber;
                line.CreditorCity = creditorAddress.EffectiveCity;
                line.CreditorCountry = creditorAddress.CountryCode;
                line.CreditorPostalCode = creditorAddress.EffectivePostalCode;

                line.CreditorClearingNumber = table.GetValueAsString(i, "Bank_ClearingNumber");
                line.CreditorBankIdentifierCode = table.GetValueAsString(i, "Bank_IdentifierCode");
                line.CreditorBankPostalCode = table.GetValueAsString(i, "Bank_PostalCode");
                line.CreditorBankName = table.GetValueAsString(i, "Bank_Name");
                line.CreditorBankCity = table.GetValueAsString(i, "Bank_City");
                line.CreditorBankStreet = table.GetValueAsString(i, "Bank_Street");
                line.CreditorBankBuildingNumber = table.GetValueAsString(i, "Bank_HouseNumber");

                var bankCountryId = table.GetValueAsInt64(i, "Bank_Country_Dimension_ID");
                // Short and Medium texts of the bank's country dimension in the document language
                // become the country code and the country name.
                line.CreditorBankCountryCode = portal.Cache.GetItemText(languageNumber, bankCountryId, "Short");
                line.CreditorBankCountryName = portal.Cache.GetItemText(languageNumber, bankCountryId, "Medium");

                line.CreditorEsrReferenceNumber = table.GetValueAsString(i, prefixForDb + "Document_ElectronicPaymentCode");

                // Only for the QR payment method, and only when CheckIsrCodeLine returns an empty
                // result for the stored value, is that value replaced by what
                // GetIsrReferenceNumber returns for it. Spaces are removed afterwards in every
                // case.
                if (line.PaymentMethod == PaymentMethodType.SwissPaymentSlip &&
                    IsrFormatHelper.CheckIsrCodeLine(line.CreditorEsrReferenceNumber).IsEmpty())
                {
                    line.CreditorEsrReferenceNumber = IsrFormatHelper.GetIsrReferenceNumber(line.CreditorEsrReferenceNumber);
                }

                line.CreditorEsrReferenceNumber = RemoveSpaces(line.CreditorEsrReferenceNumber);

                var paymentOrderBOID = table.GetValueAsInt64(i, "AccountPaymentDetail_BOID");
                // The document's payment reason is sent as the creditor notification only when
                // there is no reference number and the payment detail's BOID allows a reason. This
                // means a reference number and free text are never both set.
                if (string.IsNullOrEmpty(line.CreditorEsrReferenceNumber) &&
                    AccountPaymentDetailsUtils.PaymentReasonAllowed(paymentOrderBOID))
                {
                    line.NotificationToCreditor = table.GetValueAsString(i, prefixForDb + "Document_PaymentReason");
                }

                // The charging rule is read from the document only for IBAN and foreign-IBAN
                // payments, and only these also get DefaultPaymentChargingRule. SEPA and QR
                // payments always use SLEV.
                if (line.PaymentMethod == PaymentMethodType.Iban || line.PaymentMethod == PaymentMethodType.ForeignIban)
                {
                    var paymentChargingRuleDimensionId =
                        table.GetValueAsInt64(i, prefixForDb + "Document_PaymentChargingRule_Dimension_ID");

                    var paymentChargingRuleType = ConvertToPaymentChargingRuleType(paymentChargingRuleDimensionId);

                    line.PaymentChargingRule = paymentChargingRuleType;
                    line.DefaultPaymentChargingRule = paymentChargingRuleType;
                }
                else
                {
                    line.PaymentChargingRule = PaymentChargingRuleType.SLEV;
                }

                line.IsSalaryPayment = false;
            }

            // The bank account of the first row stands for the whole document. Files counted must
            // start with "036" followed by the first dictionary entry's payment date in yyMMdd
            // form.
            var bankACcountId = table.GetValueAsInt64(0, "BankAccount_ID");
            document.EzagOrderCount = Convert.ToInt32(portal.GetSQLValue(
                $"SELECT COUNT(*) FROM terpPaymentOrders WHERE PaymentOrder_File LIKE '036{documentData.First().Value.PaymentDate.ToString("yyMMdd")}%' AND PaymentOrder_BankAccount_ID={bankACcountId}")
            );

            return document;
        }

        /// <summary>
        /// 0 (no rule set) maps to SLEV, and the three charging-rule dimensions map to OUR, BEN and
        /// SHA. Any other ID throws, which aborts the whole GetData call.
        /// </summary>
        private PaymentChargingRuleType ConvertToPaymentChargingRuleType(long chargingRuleDimensionId)
        {
            if (chargingRuleDimensionId == 0)
            {
                return PaymentChargingRuleType.SLEV;
            }

            if (chargingRuleDimensionId == Constants.Finance.Dimensions.PaymentChargingRulePaidByCreditor.Id)
            {
                return PaymentChargingRuleType.OUR;
            }

            if (chargingRuleDimensionId == Constants.Finance.Dimensions.PaymentChargingRulePaidByDebtor.Id)
            {
                return PaymentChargingRuleType.BEN;
            }

            if (chargingRuleDimensionId == Constants.Finance.Dimensions.PaymentChargingRuleBreakDownOfCosts.Id)
            {
                return PaymentChargingRuleType.SHA;
            }


            throw new ArgumentException($"Unexpected charging rule dimension id [{chargingRuleDimensionId}]");
        }

        /// <summary>
        /// Maps the four supported payment-mode dimensions to enum values. Any other mode throws,
        /// so one row with an unsupported method stops the whole document from being built.
        /// </summary>
        private PaymentMethodType ConvertToPaymentMethodType(long paymentMethodId)
        {
            if (paymentMethodId == Constants.Finance.Dimensions.PaymentModeIban.Id)
            {
                return PaymentMethodType.Iban;
            }

            if (paymentMethodId == Constants.Finance.Dimensions.PaymentModeSepa.Id)
            {
                return PaymentMethodType.Sepa;
            }

            if (paymentMethodId == Constants.Finance.Dimensions.PaymentModeForeign.Id)
            {
                return PaymentMethodType.ForeignIban;
            }

            if (paymentMethodId == Constants.Finance.Dimensions.PaymentModeQR.Id)
            {
                return PaymentMethodType.SwissPaymentSlip;
            }

            throw new ArgumentException($"Unsupported payment method [{paymentMethodId}] ");
        }

        /// <summary>
        /// Null or empty input is returned unchanged; only the space character is removed.
        /// </summary>
        private string RemoveSpaces(string source)
        {
            if (source.IsEmpty())
                return source;

            return source.Replace(" ", string.Empty);
        }

        /// <summary>
        /// Shared by all provider instances; GetData writes one verbose entry when it starts.
        /// </summary>
        private static TraceSource ts = new TraceSource("Business.Financials.Payments");
    }
}
