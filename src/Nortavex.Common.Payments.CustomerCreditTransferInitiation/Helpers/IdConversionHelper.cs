/*
 * Converts a signed document id to and from a string. The string holds the absolute value padded
 * to at least ten digits, then a sign digit, "0" for negative and "1" otherwise, so -42 becomes
 * "00000000420".
 */
using System;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers
{
    public static class IdConversionHelper
    {
        public static string DocumentIdToSwiftString(long id)
        {
            return Math.Abs(id).ToString("0000000000") + (id < 0 ? "0" : "1");
        }

        /// <summary>
        /// Returns false on an empty string, on unparsable digits, or on a last character other
        /// than '0' or '1'. With a bad sign digit, id is still left holding the unsigned value.
        /// </summary>
        public static bool SwiftStringToDocumentId(string num, out long id)
        {
            if (num.Length > 0)
            {
                var digits = num.Substring(0, num.Length - 1);
                var signDigit = num[num.Length - 1];

                if (long.TryParse(digits, out id))
                {
                    switch (signDigit)
                    {
                        case '0':
                            id = id * (-1);
                            return true;
                        case '1':
                            return true;
                        default:
                            return false;
                    }
                }
                return false;
            }
            id = 0;
            return false;
        }
    }
}
