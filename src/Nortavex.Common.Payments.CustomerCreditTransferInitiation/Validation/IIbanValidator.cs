namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation
{
    /// <summary>
    /// Each method returns when the IBAN is valid and throws an IbanException otherwise.
    /// </summary>
    public interface IIbanValidator
    {
        void ValidateIban(string source);

        /// <summary>
        /// A valid CH or LI IBAN whose institution id (QR-IID) lies in 30000..31999.
        /// </summary>
        void ValidateQRIban(string source);

        /// <summary>
        /// A valid IBAN that is not a QR-IBAN.
        /// </summary>
        void ValidateNonQRIban(string source);
    }
}
