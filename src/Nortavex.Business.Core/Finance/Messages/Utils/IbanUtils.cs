using System;
using System.Collections.Generic;

namespace Nortavex.Business.Finance.Messages.Utils
{
    public static class IbanUtils
    {
        /// <summary>
        /// The SEPA scheme countries by the country code that opens their IBANs. Some codes stand
        /// for further territories that use them (French overseas departments, Aland, the Crown
        /// Dependencies).
        /// </summary>
        private static readonly Dictionary<string, string[]> SepaCountriesByIbanCode = CreateSepaCountries();

        private static Dictionary<string, string[]> CreateSepaCountries()
        {
            var result = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase);
            foreach (var code in new[]
                     {
                         "AD", "AL", "AT", "BE", "BG", "CH", "CY", "CZ", "DE", "DK", "EE", "ES", "GI", "GR", "HR",
                         "HU", "IE", "IS", "IT", "LI", "LT", "LU", "LV", "MC", "MD", "ME", "MK", "MT", "NL", "NO",
                         "PL", "PT", "RO", "SE", "SI", "SK", "SM", "VA"
                     })
            {
                result.Add(code, new[] { code });
            }

            result.Add("FR", new[] { "FR", "GF", "GP", "MQ", "RE", "YT", "PM", "BL", "MF" });
            result.Add("FI", new[] { "FI", "AX" });
            result.Add("GB", new[] { "GB", "GG", "JE", "IM" });
            return result;
        }

        /// <summary>
        /// The SEPA countries that the IBAN's country code stands for (e.g. "FR76..." gives FR and
        /// the French overseas departments); empty for an IBAN outside SEPA or without a code.
        /// </summary>
        public static string[] GetIbanCountryCodes(string iban)
        {
            var text = (iban ?? string.Empty).Replace(" ", string.Empty);
            if (text.Length < 2)
            {
                return new string[0];
            }

            return SepaCountriesByIbanCode.TryGetValue(text.Substring(0, 2), out var countries) ? countries : new string[0];
        }
    }
}
