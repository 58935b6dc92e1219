/*
 * Builds and reads ISR payment strings: reference codes, code lines and account numbers. GetIsrID
 * joins the ISR id and the additional reference. GetIsrCode adds the signed document id from
 * IdConversionHelper and a mod-10 check digit. GetIsrCodeLineShort and GetIsrCodeLineLong wrap
 * that code for display or for a full code line, and GetDocumentIdFromIsrReferenceNumber reads the
 * id back out. The other parse and check methods slice code lines at their ">" and "+" markers.
 * They catch exceptions and return "", the input or "ErrorFormat" instead of throwing. All methods
 * are static and share no state.
 */
using System;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers
{
    public static class IsrFormatHelper
    {
        public static string GetIsrID(string isrId, string additionalReference)
        {
            // 6-digit ISR id followed by a 4-digit additional reference. A part that is not
            // numeric is replaced by zeros. Neither part is truncated, so longer input makes the
            // result longer.
            var ret = isrId.Trim().PadLeft(6, '0');
            // Used only as the out target of TryParse. The parsed value is thrown away, and the
            // same variable is reused for the second check.
            int idInt;

            // Besides letters, any value beyond int range also fails here and becomes zeros, for
            // example a 10-digit id above 2147483647. A null isrId throws at Trim, before this
            // check.
            if (!int.TryParse(ret, out idInt))
            {
                ret = "000000";
            }

            var prefixInt = additionalReference.Trim().PadLeft(4, '0');

            if (!int.TryParse(prefixInt, out idInt))
            {
                prefixInt = "0000";
            }

            return ret + prefixInt;
        }

        public static string GetIsrCodeLineShort(string isrId, string additionalReference, long salesDocumentId)
        {
            // GetIsrCode's result is never shorter than 27 characters, so these Substring calls
            // cannot run past the end. When a longer ISR id makes the code longer than 27, the
            // characters after the 27th are left off this line.
            var isrStr = GetIsrCode(isrId, additionalReference, salesDocumentId);
            // Splits the 27-character code into groups: 2, then five groups of 5.
            return isrStr.Substring(0, 2) + " " + isrStr.Substring(2, 5) + " " + isrStr.Substring(7, 5) + " " +
                   isrStr.Substring(12, 5) + " " + isrStr.Substring(17, 5) + " " + isrStr.Substring(22, 5);
        }

        public static string GetIsrCode(string isrId, string additionalReference, long salesDocumentId)
        {
            var isrIDstr = GetIsrID(isrId, additionalReference);

            // Example: isrId "123" and additional reference "45" give "0001230045". Id 42 gives
            // "00000000421", which is padded to 16 characters, and the check digit is computed
            // over the 26 digits.
            var salesDocumentIdStr = IdConversionHelper.DocumentIdToSwiftString(salesDocumentId);
            // Left-pads the id to 26 digits total. The mod-10 check digit then makes 27.
            salesDocumentIdStr = isrIDstr + salesDocumentIdStr.PadLeft(26 - isrIDstr.Length, '0');

            var control10 = CheckDigitHelper.GetModulo10(salesDocumentIdStr);

            return salesDocumentIdStr + control10;
        }

        public static bool GetDocumentIdFromIsrReferenceNumber(string IsrReferenceNumber, out long id)
        {
            IReferenceValidator validator = new IsrValidator();
            // The reference must pass IsrValidator before any slicing, so malformed input returns
            // false instead of cutting the wrong characters.
            if (validator.IsCorrectReference(IsrReferenceNumber))
            {
                // Spaces are removed and long references are padded to 27, so the slice below is
                // counted from the right end.
                IsrReferenceNumber = FormatIsrReferenceNumber(IsrReferenceNumber);
                // Takes the 11 characters just before the final check digit, which are the id
                // digits plus the sign digit.
                return IdConversionHelper.SwiftStringToDocumentId(IsrReferenceNumber.Substring(IsrReferenceNumber.Length - 12, 11), out id);
            }
            
            // Sets the out value, which must be assigned on every path.
            id = 0;
            return false;
        }

        public static string GetIsrCodeLineLong(string isrId, string isrCode, string additionalReference, decimal amountTotal, long salesDocumentId, int discountDays)
        {
            // Zero passes this check. Only negative amounts throw.
            if (amountTotal < 0.0M)
            {
                throw new ArgumentException($"ISR code line can be generated only for a positive amount. Amount {amountTotal:f2} is invalid.");
            }
            
            string transactionCode;
            
            // Amount in cents, with fractions of a cent dropped, as 10 digits. For example, 12.345
            // becomes "0000001234".
            var amountStr = Math.Floor(amountTotal * 100).ToString("0000000000");
            var isrCodeShort = GetIsrCode(isrId, additionalReference, salesDocumentId);
            
            string isrCodeLine;

            // With no discount days, the amount is encoded with transaction code 01. Otherwise
            // code 04 is used and no amount is encoded.
            if (discountDays == 0)
            {
                transactionCode = "01";
                var control1 = CheckDigitHelper.GetModulo10(transactionCode + amountStr);
                // Layout: code, 10 amount digits, check digit, ">", the 27-character code, "+ ",
                // isrCode, ">".
                isrCodeLine = transactionCode + amountStr + control1 + ">" + isrCodeShort + "+ " + isrCode + ">";
            }
            else
            {
                transactionCode = "04";
                // With code 04 the check digit covers only the two code characters.
                var control3 = CheckDigitHelper.GetModulo10(transactionCode);
                isrCodeLine = transactionCode + control3 + ">" + isrCodeShort + "+ " + isrCode + ">";
            }

            return isrCodeLine;
        }

        public static string GetIsrMemberCodeFormatted(string isrCode)
        {
            // Returned when the code is too short or its middle part is too small. A null isrCode
            // throws.
            var isrMemberCodeFormatted = "******";
            var isrCodeStr = isrCode;

            // Formats as "xx-n-c", with leading zeros removed from the middle part. Codes that are
            // too short, or whose middle has at most one significant digit, give "******".
            if ((isrCodeStr.Length > 3) && isrCodeStr.Substring(2, isrCodeStr.Length - 3).TrimStart("0".ToCharArray()).Length > 1)
            {
                // Example: "010001234" gives "01", middle "000123" trimmed to "123", and last "4",
                // so the result is "01-123-4".
                isrMemberCodeFormatted = isrCodeStr.Substring(0, 2) + "-" +
                    isrCodeStr.Substring(2, isrCodeStr.Length - 3).TrimStart("0".ToCharArray()) + "-" +
                    isrCodeStr.Substring(isrCodeStr.Length - 1, 1);
            }
            return isrMemberCodeFormatted;
        }

        public static string FormatIsrReferenceNumber(string RefNo)
        {
            try 
            {
                if (string.IsNullOrEmpty(RefNo))
                {
                    // A null or empty reference becomes 15 zeros.
                    return "000000000000000";
                }

                var refStr = RefNo.Replace(" ", "");

                // Spaces are removed. Anything longer than 15 characters is padded to 27. Longer
                // input keeps only its last 27 characters.
                if (refStr.Length > 15)
                {
                    // Example: a 16-digit reference gets 11 leading zeros.
                    var refStrPad = refStr.PadLeft(27, Convert.ToChar("0"));
                    return refStrPad.Substring(refStrPad.Length - 27, 27);
                }

                // Example: "123" becomes 12 zeros followed by "123".
                return refStr.PadLeft(15, Convert.ToChar("0"));
            }
            catch (Exception)
            {
                // On any exception the input is returned as given.
                return RefNo;
            }
        }

        public static bool IsIsrCurrency(string CurrencyCode)
        {
            // Case-sensitive ordinal match, so "chf" is false. A null code gives false.
            return "EUR".Equals(CurrencyCode) || "CHF".Equals(CurrencyCode);
        }

        public static string GetIsrReferenceNumber(string CodeLine)
        {
            try
            {
                // The reference lies between the first ">" and the first "+". If either is
                // missing, or they are out of order, the result is empty.
                var start = CodeLine.IndexOf(">");
                // Steps past the ">" itself. A missing ">" stays -1, and the result is empty.
                if (start > -1)
                {
                    start++;
                }
                var end = CodeLine.IndexOf("+");

                if (start > -1 && end > -1 && end > start)
                {
                    // Example: "0100000012505>12345+ 010001234>" gives "12345".
                    return CodeLine.Substring(start, (end - start)).Trim();
                }
                return "";
            }
            catch (Exception)
            {
                return "";
            }
        }

        public static string GetIsrAccountNumber(string CodeLine)
        {
            try
            {
                // The account starts two characters after "+ " and runs up to the final ">".
                var start = Convert.ToInt16(CodeLine.IndexOf("+") + 2);
                // The length leaves out the last character, which is the closing ">".
                var ret = CodeLine.Substring(start, (CodeLine.Length - start) - 1);

                // Five-character accounts are returned as they are. Longer ones are formatted as
                // "xx-n-c". If the account is shorter than three characters, Substring throws and
                // an empty string is returned.
                if (ret.Length == 5)
                {
                    // The length test runs before trimming, so surrounding spaces count toward the
                    // five characters.
                    ret = ret.Trim();
                }
                else
                {
                    // Example: "010001234" splits into "01", middle "000123" and last "4". The
                    // middle goes through StringHelper.TrimStart with "0".
                    ret = ret.Substring(0, 2) + "-" + StringHelper.TrimStart(ret.Substring(2, ret.Length - 3), "0") + "-" +
                          ret.Substring(ret.Length - 1, 1);
                }

                return ret;
            }
            catch (Exception)
            {
                return "";
            }
        }
        
        public static string GetIsrAccountNumberPlain(string CodeLine)
        {
            try
            {
                // The same slice as GetIsrAccountNumber, returned without the "xx-n-c" formatting.
                var start = Convert.ToInt16(CodeLine.IndexOf("+") + 2);
                return CodeLine.Substring(start, (CodeLine.Length - start) - 1).Trim();
            }
            catch (Exception)
            {
                return "";
            }
        }

        public static string GetIsrCodeLine(string accNo, decimal amount, string refNo, string currencyCode)
        {
            if (amount < 0.0M)
            {
                // As in GetIsrCodeLineLong, zero is accepted.
                throw new ArgumentException($"ISR code line can be generated only for a positive amount. Amount {amount:f2} is invalid.");
            }

            try
            {
                var transactionCode = "";

                if ("EUR".Equals(currencyCode))
                {
                    // Only exactly "EUR" selects 21. Every other code, CHF included, uses 01.
                    transactionCode = "21";
                }
                else
                {
                    transactionCode = "01";
                }

                // Gives 15 or 27 characters, depending on the input length.
                var referenceNumber = FormatIsrReferenceNumber(refNo);

                var amountStr = "";

                // A null accNo throws here, and the catch below returns "".
                var accountNo = accNo.Trim();
                string isrCodeLine;

                if (string.IsNullOrEmpty(accountNo))
                {
                    // An empty account gives an empty code line, not an error.
                    isrCodeLine = "";
                }
                else if (StringHelper.IsNumeric(accountNo) && accountNo.Length == 5)
                {
                    // Example: 12.50 becomes "000001250". The mod-11 input is "00", the
                    // transaction code, the amount, the reference and the account joined together,
                    // and the line starts with "<" and that check value.
                    var transactionCodeStr = "00";

                    // amount*100 is not floored. Fractions of a cent are rounded by the format
                    // string.
                    amountStr = (amount * 100).ToString("000000000");
                    var control11 = CheckDigitHelper.GetModulo11(transactionCodeStr + transactionCode + amountStr + referenceNumber + accountNo);
                    isrCodeLine = "<" + control11 + transactionCodeStr + transactionCode + amountStr + "> " +
                                referenceNumber + "+ " + accountNo + ">";
                }
                else
                {
                    // Expects "xx-n-c". With fewer than three parts, posStr[2] throws and the
                    // catch returns "". A non-numeric part throws in Convert.ToInt32.
                    var posStr = accountNo.Split('-');

                    posStr[0] = Convert.ToInt32(posStr[0]).ToString("00");
                    posStr[1] = Convert.ToInt32(posStr[1]).ToString("000000");

                    // Example: "1-234-5" becomes "01", "000234" and "5", joined into "010002345".
                    accountNo = posStr[0] + posStr[1] + posStr[2];

                    // Ten digits here, not the nine used in the five-digit branch. As there,
                    // amount*100 is not floored. The check digit covers the transaction code plus
                    // the amount.
                    amountStr = (amount * 100).ToString("0000000000");
                    amountStr = amountStr + CheckDigitHelper.GetModulo10(transactionCode + amountStr);

                    isrCodeLine = transactionCode + amountStr + ">" + referenceNumber + "+ " + accountNo + ">";
                }

                return isrCodeLine;
            }
            catch (Exception)
            {
                return "";
            }
        }

        public static string CheckIsrCodeLine(string CodeLine)
        {
            try 
            {
                // Expected form: "head>reference+ account>". The split on ">" must give exactly 3
                // parts, the last of which is empty.
                if (CodeLine.IndexOf("+ ") == -1)
                {
                    return "ErrorFormat";
                }

                // A well-formed line "head>ref+ acc>" splits into "head", "ref+ acc" and "".
                var items = CodeLine.Split('>');

                if (items.GetUpperBound(0) != 2)
                {
                    return "ErrorFormat";
                }

                var fields = new string[3];
                // If the middle part has no "+", rest[1] throws and the catch returns
                // "ErrorFormat".
                var rest = items[1].Split('+');

                fields[0] = items[0];
                fields[1] = rest[0];
                // Trim removes the space that follows "+".
                fields[2] = rest[1].Trim();

                // Check digit account number
                var accountStr = fields[2].Substring(0, fields[2].Length - 1);

                // An empty account makes the Substring above throw, which also ends as
                // "ErrorFormat".
                if (StringHelper.IsNumeric(accountStr))
                {
                    if (CheckDigitHelper.GetModulo10(accountStr) != fields[2].Substring(fields[2].Length - 1, 1))
                    {
                        return "ErrorCheckDigitAccount";
                    }
                }
                else
                {
                    return "ErrorFormat";
                }

                string checkedDigits;

                // The account length picks the layout. Five characters means the "<"-prefixed
                // mod-11 line from GetIsrCodeLine. Nine means the mod-10 line with "xx-n-c"
                // accounts packed into digits.
                switch (fields[2].Length)
                {
                    case 5:
                        // The mod-11 check covers everything after the leading "<" and its 2 check
                        // digits, with all separators removed.
                        checkedDigits = CodeLine.Replace(">", "").Replace("+", "").Replace(" ", "").Substring(3);

                        if (StringHelper.IsNumeric(checkedDigits))
                        {
                            // The two characters after "<" must equal the mod-11 value of the
                            // remaining digits.
                            if (CodeLine.Substring(1, 2) != CheckDigitHelper.GetModulo11(checkedDigits))
                            {
                                return "ErrorCheckDigit";
                            }
                        }
                        else
                        {
                            return "ErrorFormat";
                        }
                        break;

                    case 9:
                        // The head without its last character is the transaction code plus the
                        // amount. The last character is their check digit.
                        checkedDigits = fields[0].Substring(0, fields[0].Length - 1);

                        if (StringHelper.IsNumeric(checkedDigits))
                        {
                            if (CheckDigitHelper.GetModulo10(checkedDigits) != fields[0].Substring(fields[0].Length - 1, 1))
                            {
                                return "ErrorCheckDigitAmount";
                            }
                        }
                        else
                        {
                            return "ErrorFormat";
                        }

                        // The reference field's last character is the check digit of all the
                        // characters before it.
                        checkedDigits = fields[1].Substring(0, fields[1].Length - 1);

                        if (StringHelper.IsNumeric(checkedDigits))
                        {
                            if (CheckDigitHelper.GetModulo10(checkedDigits) != fields[1].Substring(fields[1].Length - 1, 1))
                            {
                                return "ErrorCheckDigitReference";
                            }
                        }
                        else
                        {
                            return "ErrorFormat";
                        }
                        break;

                    default:
                        return "ErrorFormat";
                } 
                // An empty string means every check passed. Otherwise the result names the first
                // failing check.
                return "";
            }
            catch (Exception)
            {
                return "ErrorFormat";
            }
        }
    }
}
