/*
 * Turns a counterparty name into space-separated search words. Null or empty input is returned
 * unchanged.
 */
using System.Linq;
using System.Text.RegularExpressions;

namespace Nortavex.Business.Finance.Processing.Utils
{
    public class CounterPartyNameHelper
    {
        public string GetSearchString(string counterPartyName)
        {
            if (string.IsNullOrEmpty(counterPartyName))
            {
                return counterPartyName;
            }

            // Characters other than ASCII letters, space and hyphen become spaces, and words of
            // two characters or fewer are dropped. For example, "O'Brien & Co. Ltd" gives "Brien
            // Ltd".
            counterPartyName = Regex.Replace(counterPartyName, "[^a-zA-Z -]", " ").Trim();
            counterPartyName = string.Join(" ", counterPartyName.Split(
                new[] {' '},
                System.StringSplitOptions.RemoveEmptyEntries).Where(s => s.Length > 2));
            return counterPartyName;
        }
    }
}
