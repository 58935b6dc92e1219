/*
 * Supplies payment-generation data: today's date, the executing assembly's version and each
 * currency's decimal places. The constructor parses the embedded currency XML once into a
 * dictionary, which GetCurrencyDecimalPlaces then reads with a fallback.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation
{
    public class DefaultPaymentGenerationDataProvider : IPaymentGenerationDataProvider
    {
        /// <summary>
        /// Keyed by currency code; when the table lists a code more than once, the first entry's
        /// value is kept.
        /// </summary>
        private readonly IDictionary<string, byte> currencyDecimalPlaces;

        public DefaultPaymentGenerationDataProvider()
        {
            XDocument currencyDocument;
            using (System.IO.StringReader streamReader = new System.IO.StringReader(Resources.currencies))
            {
                currencyDocument = XDocument.Load(streamReader);
            }
            
            //Load element CcyTbl
            XElement ccyTblElement = currencyDocument.Root.Element("CcyTbl");
            //Load Currency and currency units
            currencyDecimalPlaces = ccyTblElement.Elements()
            .Select(i =>
            {
                // Entries without a Ccy element get an empty code and are then filtered out.
                string currency = i.Element("Ccy")?.Value ?? string.Empty;
                XElement currencyUnits = i.Element("CcyMnrUnts");
                // A missing or non-numeric CcyMnrUnts gives 0 decimal places instead of failing
                // the load.
                return new { currencyCode = currency, decimalPlaces = currencyUnits == null ? (byte)0 : byte.TryParse(currencyUnits.Value, out byte result) ? result : (byte)0 };
            })
            .Where(i => !string.IsNullOrEmpty(i.currencyCode))
            .GroupBy(i => i.currencyCode)
            .ToDictionary(i => i.Key, i => i.First().decimalPlaces);
        }

        public DateTime GetCreated()
        {
            // Local date with the time part set to midnight.
            return DateTime.Today;
        }

        public byte GetCurrencyDecimalPlaces(string currencyCode)
        {
            // Uses the default ordinal comparison, so lookup is case-sensitive. Unknown codes get
            // 2, and a null code makes TryGetValue throw ArgumentNullException.
            if (currencyDecimalPlaces.TryGetValue(currencyCode, out byte value))
            {
                return value;
            }

            return 2;
        }

        public Version GetVersion()
        {
            return Assembly.GetExecutingAssembly().GetName().Version;
        }
    }
}
