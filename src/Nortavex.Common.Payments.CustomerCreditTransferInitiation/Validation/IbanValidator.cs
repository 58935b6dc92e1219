using System.Text.RegularExpressions;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation
{
    /// <summary>
    /// IBAN checks in electronic form (no spaces, upper case): country code, 2 check digits and
    /// up to 30 letters or digits, with the ISO 7064 mod-97 check. Swiss and Liechtenstein IBANs
    /// are QR-IBANs when their institution id (the 5 digits after the check digits) lies in
    /// 30000..31999.
    /// </summary>
    public class IbanValidator : IIbanValidator
    {
        private const string IbanFormat = "^[A-Z]{2}[0-9]{2}[A-Z0-9]{11,30}$";

        private const int QRIIDMin = 30000;
        private const int QRIIDMax = 31999;

        public void ValidateIban(string source)
        {
            if (string.IsNullOrEmpty(source) || Regex.IsMatch(source, IbanFormat) == false)
            {
                throw new IbanException("ErrorIbanFormat", $"Invalid IBAN format: [{source}]", source);
            }

            // Moves country code and check digits to the end, e.g. "CH9300762011623852957"
            // becomes "00762011623852957CH93"; a valid IBAN leaves a remainder of 1.
            var move = source.Substring(4) + source.Substring(0, 4);
            if (CheckDigitHelper.GetMod97(move) != 1)
            {
                throw new IbanException("ErrorIbanCheckDigit", $"Invalid IBAN check digits: [{source}]", source);
            }
        }

        public void ValidateQRIban(string source)
        {
            ValidateIban(source);

            if (!IsQRCountry(source))
            {
                throw new IbanException("ErrorQRIbanCountryCode", $"Only IBANs with CH or LI country code permitted: [{source}]", source);
            }

            var qriid = GetInstitutionId(source);
            if (qriid < QRIIDMin || qriid > QRIIDMax)
            {
                throw new IbanException("ErrorQRIIDRange", $"QR IBAN should have QR-IID between {QRIIDMin} and {QRIIDMax} starting at index 4: [{qriid}]", source, qriid);
            }
        }

        public void ValidateNonQRIban(string source)
        {
            ValidateIban(source);

            if (!IsQRCountry(source))
            {
                return;
            }

            var qriid = GetInstitutionId(source);
            if (qriid >= QRIIDMin && qriid <= QRIIDMax)
            {
                throw new IbanException("ErrorNonQRIIDRange", $"QR IBAN is not permitted here, QR-IID [{qriid}]: [{source}]", source, qriid);
            }
        }

        private static bool IsQRCountry(string iban)
        {
            return iban.StartsWith("CH") || iban.StartsWith("LI");
        }

        /// <summary>
        /// The 5 characters after the check digits; 0 when they are not all digits.
        /// </summary>
        private static int GetInstitutionId(string iban)
        {
            int.TryParse(iban.Substring(4, 5), out var id);
            return id;
        }
    }
}
