/*
 * Maps an amount between its positional QR-code fields and AmountInfo. Position 1 holds the
 * decimal value and position 2 the currency code, both for reading and writing.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Nortavex.Controls.QRCode.Invoice;

namespace Nortavex.Business.QRCode.Invoice
{
    public class AmountQRCodeConverter
    {
        /// <summary>
        /// The highest field position, which is 2.
        /// </summary>
        public int Capacity => initActions.Keys.Max();

        private readonly IDictionary<int, Action<AmountInfo, string>> initActions = new Dictionary<int, Action<AmountInfo, string>>()
        {
            { 1, (item, info) =>
                {
                    // Parsing uses the invariant culture, so "1234.5" gives 1234.5. Text that
                    // cannot be parsed, such as "abc", gives 0.
                    item.Value = decimal.TryParse(info, NumberStyles.Number, CultureInfo.InvariantCulture, out decimal value)
                        ? value
                        : 0;

                }
            },
            { 2, (item, info) =>
                {
                    item.CurrencyCode = info;
                }
            },
        };

        public AmountInfo From(IEnumerable<string> source)
        {
            var item = new AmountInfo();

            var i = 1;
            foreach (var info in source)
            {
                // Positions start at 1, so a source with more than Capacity entries reaches a
                // missing key, and the dictionary throws.
                initActions[i].Invoke(item, info);
                i++;
            }

            return item;
        }

        public IEnumerable<string> To(AmountInfo data)
        {
            // An amount of zero is emitted as null. Other amounts get two decimals with a dot, so
            // 1234.5 becomes "1234.50".
            var value = data.Value != 0 ? string.Format(CultureInfo.InvariantCulture, "{0:f2}", data.Value) : null;
            yield return value;
            yield return data.CurrencyCode;
        }
    }
}
