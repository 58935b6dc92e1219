/*
 * A payment reference number plus the IsCreditor flag, with no validation.
 */
namespace Nortavex.Business.QRCode.Invoice
{
    public class PaymentReferenceInfo
    {
        public bool IsCreditor { get; set; }

        public string Number { get; set; }
    }
}
