/*
 * Converts a payment reference between two positional QR-code fields and PaymentReferenceInfo:
 * first the type code, then the number. SCOR marks a creditor reference and QRR a non-creditor
 * one.
 */
using System.Collections.Generic;
using System.Linq;
using Nortavex.Controls.QRCode.Invoice;

namespace Nortavex.Business.QRCode.Invoice
{
    public class PaymentReferenceQRCodeConverter
    {
        public int Capacity => 2;

        private IDictionary<string, bool> types = new Dictionary<string, bool>()
        {
            { "SCOR", true },
            { "QRR", false },
        };

        public PaymentReferenceInfo From(IEnumerable<string> source)
        {
            PaymentReferenceInfo result = null;
            var i = 1;
            foreach (var info in source)
            {
                if (i == 1)
                {
                    // Any other type, including null or NON, returns null at once, and the number
                    // field is never read.
                    if (!types.TryGetValue(info ?? string.Empty, out bool isCreditor))
                    {
                        return result;
                    }
                    result = new PaymentReferenceInfo()
                    {
                        IsCreditor = isCreditor
                    };
                    i++;
                    continue;
                }

                // Each field after the first overwrites Number, so the last one wins.
                result.Number = info;
                i++;
            }
            return result;
        }

        public IEnumerable<string> To(PaymentReferenceInfo data)
        {
            // Null data is written as type NON with a null number. Otherwise the type is the first
            // key whose flag equals IsCreditor.
            var refType = data != null
                ? types.Where(i => i.Value == data.IsCreditor).Select(i=> i.Key).First()
                : "NON";

            yield return refType;
            yield return data?.Number;
        }
    }
}
