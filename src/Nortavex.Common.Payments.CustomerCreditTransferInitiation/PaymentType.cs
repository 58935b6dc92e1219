/*
 * Kinds of credit transfer that each PaymentItemInfo names in its PaymentType.
 */
namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation
{
    public enum PaymentType
    {
        DomesticPaymentInNationalCurrency,
        DomesticPaymentInForeignCurrency,
        Sepa,
        Swift,
        InstantPayment
    }
}
