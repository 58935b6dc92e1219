namespace Nortavex.Business.Finance.Messages
{
    /// <summary>
    /// How a payment order line is paid, from the document's payment mode (IBAN, SEPA, foreign
    /// IBAN, Swiss QR/ISR payment slip).
    /// </summary>
    public enum PaymentMethodType
    {
        Iban,
        Sepa,
        ForeignIban,
        SwissPaymentSlip
    }
}
