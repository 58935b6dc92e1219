/*
 * Computes check values over digit strings. One method carries a running value through a lookup
 * table to get one digit, one takes a weighted sum modulo 11 over exactly 33 characters to get two
 * digits, and one takes a modulo 97 remainder over letters and digits. The methods are static and
 * share no state.
 */
using System;
using System.Linq;
using System.Linq.Expressions;
using System.Numerics;
using System.Text;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers
{
    public static class CheckDigitHelper
    {
        /// <summary>
        /// Each digit is combined with the running carry s and looked up in mt, so the final s
        /// depends on every digit and its position; mtStr then maps s to (10 - s) mod 10. Null or
        /// empty input leaves s at 0 and returns "0". Example: for "1", s = mt[1] = 9, and mtStr[9]
        /// is "1".
        /// </summary>
        public static string GetModulo10(string t)
        {
            int[] mt = { 0, 9, 4, 6, 8, 2, 7, 1, 3, 5};
            
            string[] mtStr = { "0", "9", "8", "7", "6", "5", "4", "3", "2", "1" };

            var s = 0;
            if (!string.IsNullOrEmpty(t))
            {
                for (int i = 0; i <= t.Length - 1; i++)
                {
                    var n = (int)char.GetNumericValue(t[i]);
                    s = mt[(n + s) % 10];
                }
            }
            return mtStr[s];
        }

        /// <summary>
        /// Returns "" unless the input has exactly 33 characters, or if anything in the loop
        /// throws. The weights repeat every six positions as 4, 3, 2, 7, 6, 5. A remainder r of 0
        /// gives "00", otherwise 11 - r padded to two digits, so r = 1 gives "10" and r = 9 gives
        /// "02".
        /// </summary>
        public static string GetModulo11(string t)
        {
            try
            {
                if (string.IsNullOrEmpty(t) || t.Length != 33)
                {
                    return "";
                }

                var s = 0;
                for (int i = 0; i <= t.Length - 1; i++)
                {
                    var n = (int)char.GetNumericValue(t[i]);
                    switch (i)
                    {
                        case 3:
                        case 9:
                        case 15:
                        case 21:
                        case 27:
                            s += n * 7;
                            break;
                        case 4:
                        case 10:
                        case 16:
                        case 22:
                        case 28:
                            s += n * 6;
                            break;
                        case 5:
                        case 11:
                        case 17:
                        case 23:
                        case 29:
                            s += n * 5;
                            break;
                        case 0:
                        case 6:
                        case 12:
                        case 18:
                        case 24:
                        case 30:
                            s += n * 4;
                            break;
                        case 1:
                        case 7:
                        case 13:
                        case 19:
                        case 25:
                        case 31:
                            s += n * 3;
                            break;
                        case 2:
                        case 8:
                        case 14:
                        case 20:
                        case 26:
                        case 32:
                            s += n * 2;
                            break;
                    }
                }

                var r = s % 11;
                if (r == 0)
                {
                    return "00";
                }
                return (11 - r).ToString("00");
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Bytes at or above 'A' become their code minus 55 (A = 10, Z = 35), and other bytes
        /// become their code minus 48. The numbers are joined as decimal text and reduced modulo
        /// 97, so "A1" gives "101" and then 4. Text that does not parse, such as empty input,
        /// leaves the value at 0.
        /// </summary>
        public static int GetMod97(string value)
        {
            var beforeMod97 = new StringBuilder();

            var ascii = Encoding.ASCII.GetBytes(value);

            byte charA = 65;
            byte zero = 48;

            foreach (var character in ascii)
            {
                beforeMod97.Append(character >= charA ? (character - charA + 10) : (character - zero));
            }

            BigInteger.TryParse(beforeMod97.ToString(), out var afterMod97);

            return (int)(afterMod97 % 97);
        }
    }
}
