/*
 * Carries account, currency, amount, IBAN, reference number, message and information as plain
 * settable properties, without the text normalization InvoiceInfo applies.
 */
namespace Nortavex.Business.QRCode.Invoice
{
    public class UpdateInfo
    {
        public long AccountId { get; set; }

        public long CurrencyId { get; set; }

        public decimal Amount { get; set; }

        public string Iban { get; set; }

        public string ReferenceNumber { get; set; }

        public string Message { get; set; }

        public string Information { get; set; }
    }
}
