/*
 * Checks a payment and its items and hands back every problem found as an exception object instead
 * of throwing. Validate is a lazy iterator, so checks run, and the data provider is called, only
 * while the caller enumerates. For each item it runs the common amount and currency checks, then
 * each per-type method, then the debtor and creditor checks. Each per-type method exits at once
 * unless the item has its type and a creditor. After all items, it reports mixed currencies and
 * mixed debtor bank accounts across the payment.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation
{
    public class PaymentValidator : IPaymentValidator
    {
        private readonly IPaymentGenerationDataProvider dataProvider;
        private readonly IIbanValidator ibanValidator;

        /// <summary>
        /// Items of type DomesticPaymentInNationalCurrency must use one of these codes, while
        /// DomesticPaymentInForeignCurrency items must use a code outside this set.
        /// </summary>
        private readonly HashSet<string> currencyCodesForDomestic = new HashSet<string> { "CHF", "EUR" };
        /// <summary>
        /// InstantPayment items are limited to CHF.
        /// </summary>
        private readonly HashSet<string> currencyCodesForInstantPayment = new HashSet<string> { "CHF" };

        /// <summary>
        /// An item with a type outside this set gets an ArgumentOutOfRangeException, and every
        /// per-type method then skips it.
        /// </summary>
        private readonly HashSet<PaymentType> allowedPaymentTypes = new HashSet<PaymentType>
        {
            PaymentType.DomesticPaymentInNationalCurrency,
            PaymentType.DomesticPaymentInForeignCurrency,
            PaymentType.Sepa,
            PaymentType.Swift,
            PaymentType.InstantPayment
        };

        public PaymentValidator(IPaymentGenerationDataProvider dataProvider, IIbanValidator ibanValidator)
        {
            this.dataProvider = dataProvider;
            this.ibanValidator = ibanValidator;
        }

        /// <summary>
        /// Errors come out in item order: common checks first, then per-type, debtor and creditor
        /// checks, and the cross-item checks come last. When Count is zero, only one
        /// EmptyPropertyException is produced and the items are not looked at.
        /// </summary>
        public IEnumerable<Exception> Validate(PaymentInfo payment)
        {
            if (payment.Count == 0)
            {
                yield return new EmptyPropertyException(nameof(PaymentInfo), nameof(PaymentInfo.Count));
                yield break;
            }

            // Distinct values collected from all items; they feed the two checks after the loop.
            var currencyCodes = new HashSet<string>();
            var debtorBankAccountIds = new HashSet<long>();

            foreach (var item in payment.Items)
            {
                // An empty currency code is reported here and kept out of currencyCodes, so it
                // never counts as a different currency in the final check.
                if (string.IsNullOrEmpty(item.CurrencyCode))
                {
                    yield return new EmptyPropertyException(nameof(PaymentItemInfo), nameof(PaymentItemInfo.CurrencyCode));
                }
                else
                {
                    currencyCodes.Add(item.CurrencyCode);
                }
                
                // Zero is rejected as well as negative amounts.
                if (item.Amount <= 0.0M)
                {
                    yield return new ArgumentOutOfRangeException(nameof(item.Amount));
                }

                // The amount must already be rounded to the currency's decimal places. With 2
                // places, 10.10 rounds to itself and passes, while 10.125 rounds to 10.12, leaving
                // a difference of -0.005 and an error. This runs even when the currency code was
                // empty above.
                var currencyDecimalPlaces = dataProvider.GetCurrencyDecimalPlaces(item.CurrencyCode);
                if (decimal.Round(item.Amount, Convert.ToInt32(currencyDecimalPlaces)) - item.Amount != decimal.Zero)
                {
                    yield return new ArgumentException($"Decimal places for currency {item.CurrencyCode} in amount should be {currencyDecimalPlaces}", nameof(item.Amount));
                }

                if (!allowedPaymentTypes.Contains(item.PaymentType))
                {
                    yield return new ArgumentOutOfRangeException(nameof(item.PaymentType));
                }
                
                // Only the method matching the item's type yields anything, so these five loops
                // add at most one group of type-specific errors per item.
                foreach (var ex in GetDomesticPaymentInNationalCurrencyExceptions(item))
                {
                    yield return ex;
                }

                foreach (var ex in GetDomesticPaymentInForeignCurrencyExceptions(item))
                {
                    yield return ex;
                }

                foreach (var ex in GetSepaExceptions(item))
                {
                    yield return ex;
                }

                foreach (var ex in GetSwiftExceptions(item))
                {
                    yield return ex;
                }

                foreach (var ex in GetInstantPaymentExceptions(item))
                {
                    yield return ex;
                }

                // A null Debtor yields ArgumentNullException here, and the debtor checks below
                // are skipped.
                foreach (var ex in GetAccountExceptions("Debtor", item.Debtor))
                {
                    yield return ex;
                }

                if (item.Debtor != null)
                {
                    if (string.IsNullOrEmpty(item.Debtor.Iban))
                    {
                        yield return new EmptyPropertyException("Debtor", nameof(item.Debtor.Iban));
                    }
                    else
                    {
                        // The debtor IBAN is always validated by the non-QR rule, since no QR flag
                        // is passed.
                        var ibanError = GetIbanException(item.Debtor.Iban);
                        if (ibanError != null)
                        {
                            yield return ibanError;
                        }
                    }
                    
                    // Exactly one debtor bank identifier is required. Having neither is reported
                    // against Bic, and having both gives an ArgumentException.
                    if (string.IsNullOrEmpty(item.Debtor.Bic) && string.IsNullOrEmpty(item.Debtor.ClearingNumber))
                    {
                        yield return new EmptyPropertyException("Debtor", nameof(item.Debtor.Bic));
                    }

                    if (!string.IsNullOrEmpty(item.Debtor.Bic) && !string.IsNullOrEmpty(item.Debtor.ClearingNumber))
                    {
                        yield return new ArgumentException("There are two debtor identifiers: by BIC and ClearingNumber!");
                    }
                    
                    // Only items with a debtor add to this set, so a null debtor does not count
                    // toward the mixed-account check.
                    debtorBankAccountIds.Add(item.Debtor.BankAccountId);
                }

                // A null creditor produces an ArgumentNullException here; every per-type method
                // has already skipped that item.
                foreach (var ex in GetAccountExceptions("Creditor", item.Creditor))
                {
                    yield return ex;
                }
            }

            // Reported once for the whole payment, listing every distinct code seen, for example
            // one CHF item and one EUR item.
            if (currencyCodes.Count > 1)
            {
                var v = "There are items with different currencies: " + string.Join(", ", currencyCodes);
                yield return new CurrencyException(v);
            }

            // All items must draw on the same debtor bank account; several distinct ids give one
            // exception listing them.
            if (debtorBankAccountIds.Count > 1)
            {
                var v = "There are items with different DebtorBankAccounts: " + string.Join(", ", debtorBankAccountIds);
                yield return new DebtorBankAccountException(v);
            }
        }

        /// <summary>
        /// An empty IBAN is reported, otherwise the creditor's IsQR flag selects QR or non-QR IBAN
        /// validation. The currency must be CHF or EUR. The remaining rules split on IsQR: QR needs
        /// an ISR reference and forbids a notification, non-QR allows an optional SCOR reference.
        /// </summary>
        private IEnumerable<Exception> GetDomesticPaymentInNationalCurrencyExceptions(PaymentItemInfo info)
        {
            if (info.PaymentType != PaymentType.DomesticPaymentInNationalCurrency || info.Creditor == null)
            {
                yield break;
            }
            
            if (string.IsNullOrEmpty(info.Creditor.Iban))
            {
                yield return new EmptyPropertyException("Creditor", nameof(info.Creditor.Iban));
            }
            else
            {
                var ibanError = GetIbanException(info.Creditor.Iban, info.Creditor.IsQR);
                if (ibanError != null)
                {
                    yield return ibanError;
                }
            }
            
            if (!currencyCodesForDomestic.Contains(info.CurrencyCode))
            {
                var v = "Unsupported currency. Payments of type DomesticPaymentInNationalCurrency do not support " +
                        info.CurrencyCode + " currency";
                yield return new ArgumentException(v);
            }
            
            // In the QR case the reference is required, must contain no spaces and must pass
            // IsrValidator. Any notification to the creditor is also rejected.
            if (info.Creditor.IsQR)
            {
                if (string.IsNullOrEmpty(info.Creditor.ReferenceNumber))
                {
                    yield return new EmptyPropertyException("Creditor", nameof(info.Creditor.ReferenceNumber));
                }
                else if (info.Creditor.ReferenceNumber.Contains(" ") ||
                    new IsrValidator().IsCorrectReference(info.Creditor.ReferenceNumber) == false)
                {
                    var v = "Unsupported reference number. Only ISR reference number is supported";
                    yield return new ArgumentException(v);
                }
                
                if (!string.IsNullOrEmpty(info.NotificationToCreditor))
                {
                    var v = "Unsupported field. Payments of type DomesticPaymentInNationalCurrency with QR Reference does not support notification to the creditor";
                    yield return new ArgumentException(v);
                }
            }
            else
            {
                // Needs at least one creditor identifier. Since an empty IBAN was already reported
                // above, a creditor with no identifier at all yields two errors.
                if (string.IsNullOrEmpty(info.Creditor.Iban) && string.IsNullOrEmpty(info.Creditor.Bic) && string.IsNullOrEmpty(info.Creditor.ClearingNumber))
                {
                    yield return new EmptyPropertyException("Creditor", nameof(info.Creditor.Bic));
                }
                
                // The reference is optional, but if present it must pass the SCOR check, and it
                // then rules out a notification to the creditor.
                if (!string.IsNullOrEmpty(info.Creditor.ReferenceNumber) && new ScorValidator().IsCorrectReference(info.Creditor.ReferenceNumber) == false)
                {
                    var v = "Unsupported reference number. Only SCOR reference number is supported or no reference number at all";
                    yield return new ArgumentException(v);
                }

                if (!string.IsNullOrEmpty(info.Creditor.ReferenceNumber) && !string.IsNullOrEmpty(info.NotificationToCreditor))
                {
                    var v = "Unsupported field. Payments of type DomesticPaymentInNationalCurrency with SCOR Reference does not support notification to the creditor";
                    yield return new ArgumentException(v);
                }
            }
        }

        /// <summary>
        /// Requires a valid creditor IBAN, a currency outside CHF and EUR, a charging rule other
        /// than None, and a creditor BIC or clearing number. Each failure adds its own error.
        /// </summary>
        private IEnumerable<Exception> GetDomesticPaymentInForeignCurrencyExceptions(PaymentItemInfo info)
        {
            if (info.PaymentType != PaymentType.DomesticPaymentInForeignCurrency || info.Creditor == null)
            {
                yield break;
            }
            
            if (string.IsNullOrEmpty(info.Creditor.Iban))
            {
                yield return new EmptyPropertyException("Creditor", nameof(info.Creditor.Iban));
            }
            else
            {
                var ibanError = GetIbanException(info.Creditor.Iban, info.Creditor.IsQR);
                if (ibanError != null)
                {
                    yield return ibanError;
                }
            }
            
            if (currencyCodesForDomestic.Contains(info.CurrencyCode))
            {
                var v = "Unsupported currency. Payments of type DomesticPaymentInForeignCurrency do not support " +
                        info.CurrencyCode + " currency";
                yield return new ArgumentException(v);
            }

            if (info.PaymentChargingRule == PaymentChargingRule.None)
            {
                yield return new EmptyPropertyException(nameof(PaymentItemInfo), nameof(PaymentItemInfo.PaymentChargingRule));
            }

            if (string.IsNullOrEmpty(info.Creditor.Bic) && string.IsNullOrEmpty(info.Creditor.ClearingNumber))
            {
                yield return new EmptyPropertyException("Creditor", nameof(info.Creditor.Bic));
            }
        }

        /// <summary>
        /// SEPA items need a valid creditor IBAN and a creditor BIC, and the currency must be
        /// exactly "EUR"; a null code fails this too.
        /// </summary>
        private IEnumerable<Exception> GetSepaExceptions(PaymentItemInfo info)
        {
            if (info.PaymentType != PaymentType.Sepa || info.Creditor == null)
            {
                yield break;
            }

            if (string.IsNullOrEmpty(info.Creditor.Iban))
            {
                yield return new EmptyPropertyException("Creditor", nameof(info.Creditor.Iban));
            }
            else
            {
                var ibanError = GetIbanException(info.Creditor.Iban, info.Creditor.IsQR);
                if (ibanError != null)
                {
                    yield return ibanError;
                }
            }

            if (string.IsNullOrEmpty(info.Creditor.Bic))
            {
                yield return new EmptyPropertyException("Creditor", nameof(info.Creditor.Bic));
            }

            if (info.CurrencyCode != "EUR")
            {
                var v = "Unsupported currency. Payments of type SEPA do not support " + info.CurrencyCode + " currency";
                yield return new ArgumentException(v);
            }
        }

        /// <summary>
        /// SWIFT items need a charging rule. A BankAccountNumber may stand in for a missing IBAN,
        /// and only a missing pair of both is reported. Without a BIC, the bank must instead be
        /// named and fully addressed.
        /// </summary>
        private IEnumerable<Exception> GetSwiftExceptions(PaymentItemInfo info)
        {
            if (info.PaymentType != PaymentType.Swift || info.Creditor == null)
            {
                yield break;
            }

            if (info.PaymentChargingRule == PaymentChargingRule.None)
            {
                yield return new EmptyPropertyException(nameof(PaymentItemInfo), nameof(PaymentItemInfo.PaymentChargingRule));
            }

            if (string.IsNullOrEmpty(info.Creditor.Iban))
            {
                if (string.IsNullOrEmpty(info.Creditor.BankAccountNumber))
                {
                    yield return new EmptyPropertyException("Creditor", nameof(info.Creditor.Iban));
                }
            }
            else
            {
                var ibanError = GetIbanException(info.Creditor.Iban, info.Creditor.IsQR);
                if (ibanError != null)
                {
                    yield return ibanError;
                }
            }
            
            if (string.IsNullOrEmpty(info.Creditor.Bic))
            {
                if (string.IsNullOrEmpty(info.Creditor.BankName))
                {
                    yield return new EmptyPropertyException("Creditor", nameof(info.Creditor.BankName));
                }

                // Missing bank address parts are gathered so that a single error names them all,
                // for example "BankCity, BankStreet".
                var emptyAddressFields = new List<string>();

                if (string.IsNullOrEmpty(info.Creditor.BankCity))
                {
                    emptyAddressFields.Add(nameof(info.Creditor.BankCity));
                }

                if (string.IsNullOrEmpty(info.Creditor.BankPostalCode))
                {
                    emptyAddressFields.Add(nameof(info.Creditor.BankPostalCode));
                }

                if (string.IsNullOrEmpty(info.Creditor.BankStreet))
                {
                    emptyAddressFields.Add(nameof(info.Creditor.BankStreet));
                }

                if (string.IsNullOrEmpty(info.Creditor.BankCountryCode))
                {
                    emptyAddressFields.Add(nameof(info.Creditor.BankCountryCode));
                }

                if (string.IsNullOrEmpty(info.Creditor.BankBuildingNumber))
                {
                    emptyAddressFields.Add(nameof(info.Creditor.BankBuildingNumber));
                }

                if (emptyAddressFields.Count > 0)
                {
                    yield return new EmptyPropertyException("Creditor address", string.Join(", ", emptyAddressFields));
                }

                // A clearing number is usable only when the creditor's GetPaymentExternalCode
                // returns a non-empty value for the bank's country. A clearing number with a
                // country but no such code is rejected.
                if (!string.IsNullOrEmpty(info.Creditor.ClearingNumber) &&
                    !string.IsNullOrEmpty(info.Creditor.BankCountryCode) &&
                    string.IsNullOrEmpty(info.Creditor.GetPaymentExternalCode()))
                {
                    var v = $"Payments by bank code are not supported for [{info.Creditor.BankCountryCode}] country. Use international bank identification code instead or may be bank name and address is enought.";
                    yield return new ArgumentException(v, nameof(info.Creditor.BankCountryCode));
                }
            }
        }

        /// <summary>
        /// Uses the same IBAN, QR and SCOR rules as the national-currency check, but only CHF is
        /// accepted as the currency.
        /// </summary>
        private IEnumerable<Exception> GetInstantPaymentExceptions(PaymentItemInfo info)
        {
            if (info.PaymentType != PaymentType.InstantPayment || info.Creditor == null)
            {
                yield break;
            }

            if (string.IsNullOrEmpty(info.Creditor.Iban))
            {
                yield return new EmptyPropertyException("Creditor", nameof(info.Creditor.Iban));
            }
            else
            {
                var ibanError = GetIbanException(info.Creditor.Iban, info.Creditor.IsQR);
                if (ibanError != null)
                {
                    yield return ibanError;
                }
            }

            if (!currencyCodesForInstantPayment.Contains(info.CurrencyCode))
            {
                var v = "Unsupported currency. Payments of type InstantPayment do not support " +
                        info.CurrencyCode + " currency";
                yield return new ArgumentException(v);
            }

            if (info.Creditor.IsQR)
            {
                if (string.IsNullOrEmpty(info.Creditor.ReferenceNumber))
                {
                    yield return new EmptyPropertyException("Creditor", nameof(info.Creditor.ReferenceNumber));
                }
                else if (info.Creditor.ReferenceNumber.Contains(" ") ||
                    new IsrValidator().IsCorrectReference(info.Creditor.ReferenceNumber) == false)
                {
                    var v = "Unsupported reference number. Only ISR reference number is supported";
                    yield return new ArgumentException(v);
                }

                if (!string.IsNullOrEmpty(info.NotificationToCreditor))
                {
                    var v =
                        "Unsupported field. Payments of type InstantPayment with QR Reference does not support notification to the creditor";
                    yield return new ArgumentException(v);
                }
            }
            else
            {
                if (string.IsNullOrEmpty(info.Creditor.Iban) && string.IsNullOrEmpty(info.Creditor.Bic) && string.IsNullOrEmpty(info.Creditor.ClearingNumber))
                {
                    yield return new EmptyPropertyException("Creditor", nameof(info.Creditor.Bic));
                }

                if (!string.IsNullOrEmpty(info.Creditor.ReferenceNumber) &&
                    new ScorValidator().IsCorrectReference(info.Creditor.ReferenceNumber) == false)
                {
                    var v =
                        "Unsupported reference number. Only SCOR reference number is supported or no reference number at all";
                    yield return new ArgumentException(v);
                }

                if (!string.IsNullOrEmpty(info.Creditor.ReferenceNumber) &&
                    !string.IsNullOrEmpty(info.NotificationToCreditor))
                {
                    var v =
                        "Unsupported field. Payments of type InstantPayment with SCOR Reference does not support notification to the creditor";
                    yield return new ArgumentException(v);
                }
            }
        }

        /// <summary>
        /// A null account yields a single ArgumentNullException named after the role, "Debtor" or
        /// "Creditor", and no further checks. Otherwise LastName is required, and a missing Country
        /// is reported as a "&lt;role&gt; address" error.
        /// </summary>
        private IEnumerable<Exception> GetAccountExceptions(string name, AccountInfo info)
        {
            if (info == null)
            {
                yield return new ArgumentNullException(name);
                yield break;
            }
            
            if (string.IsNullOrEmpty(info.LastName))
            {
                yield return new EmptyPropertyException(name, nameof(info.LastName));
            }

            var emptyAddressFields = new List<string>();

            if (string.IsNullOrEmpty(info.Country))
            {
                emptyAddressFields.Add(nameof(info.Country));
            }
            
            if (emptyAddressFields.Count > 0)
            {
                yield return new EmptyPropertyException(name + " address", string.Join(", ", emptyAddressFields));
            }
        }

        /// <summary>
        /// Turns an IbanException thrown by the validator into a return value, with null meaning
        /// valid. Exceptions of other types are not caught and escape to whoever is enumerating
        /// Validate.
        /// </summary>
        private IbanException GetIbanException(string source, bool isQR = false)
        {
            try
            {
                if (isQR)
                {
                    ibanValidator.ValidateQRIban(source);
                }
                else
                {
                    ibanValidator.ValidateNonQRIban(source);
                }

                return null;
            }
            catch (IbanException ex)
            {
                return ex;
            }
        }
    }
}
