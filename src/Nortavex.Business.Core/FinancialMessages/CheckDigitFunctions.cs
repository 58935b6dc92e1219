using System.Linq;

namespace Nortavex.Business.FinancialMessages
{
    public static class CheckDigitFunctions
    {
        /// <summary>
        /// A BIC as stored: without blanks and in capitals ("ubsw ch zh 80a" gives "UBSWCHZH80A");
        /// null and empty stay as they are.
        /// </summary>
        public static string FormatBIC(string bic)
        {
            if (string.IsNullOrEmpty(bic))
            {
                return bic;
            }

            return new string(bic.Where(c => !char.IsWhiteSpace(c)).ToArray()).ToUpperInvariant();
        }
    }
}
