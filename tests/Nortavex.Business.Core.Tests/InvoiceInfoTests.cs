/*
 * Checks that InvoiceInfo's setters clean QR-bill text: accents are dropped, each line-break
 * character becomes a space, characters outside Latin-1 become "?", and text over 100 characters
 * is cut.
 */
using Nortavex.Business.QRCode.Invoice;
using Xunit;

namespace Nortavex.Business.Core.Tests
{
    public class InvoiceInfoTests
    {
        [Fact]
        public void QrBillTextFieldsKeepOnlyLatin1WithoutAccentsOrBreaksAndAreCut()
        {
            var info = new InvoiceInfo
            {
                Message = "Rechnung für Müller\r\nTotal 12 \u20AC",
                Information = new string('x', 120),
            };

            Assert.Equal("Rechnung fur Muller  Total 12 ?", info.Message);
            Assert.Equal(100, info.Information.Length);
        }
    }
}
