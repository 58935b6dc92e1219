/*
 * Pairs an invoice amount with its currency code, with no validation.
 */
namespace Nortavex.Business.QRCode.Invoice
{
    public class AmountInfo
    {
        public decimal Value { get; set; }

        public string CurrencyCode { get; set; }
    }
}
