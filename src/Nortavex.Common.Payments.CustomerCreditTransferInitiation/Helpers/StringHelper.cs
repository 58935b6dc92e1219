using System.Linq;
using System.Text;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers
{
    /// <summary>
    /// Text helpers for payment files: character set conversions, cutting to a field length and
    /// digit checks.
    /// </summary>
    public static class StringHelper
    {
        private const string SwiftCharacters =
            "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789/-?:().,'+ ";

        /// <summary>
        /// True for a non-empty string of the digits 0-9 only.
        /// </summary>
        public static bool IsNumeric(string value)
        {
            return !string.IsNullOrEmpty(value) && value.All(c => c >= '0' && c <= '9');
        }

        /// <summary>
        /// Removes every leading occurrence of trimString, e.g. ("000123", "0") gives "123".
        /// </summary>
        public static string TrimStart(string value, string trimString)
        {
            if (string.IsNullOrEmpty(value) || string.IsNullOrEmpty(trimString))
            {
                return value;
            }

            while (value.StartsWith(trimString))
            {
                value = value.Substring(trimString.Length);
            }

            return value;
        }

        /// <summary>
        /// The first length characters, or the whole text when it is shorter.
        /// </summary>
        public static string Left(this string value, int length)
        {
            if (value == null || value.Length <= length)
            {
                return value;
            }

            return value.Substring(0, length);
        }

        /// <summary>
        /// The document id in its SWIFT form, see IdConversionHelper.DocumentIdToSwiftString.
        /// </summary>
        public static string DoSwiftConversion(this long id)
        {
            return IdConversionHelper.DocumentIdToSwiftString(id);
        }

        /// <summary>
        /// Keeps the SWIFT character set (a-z A-Z 0-9 / - ? : ( ) . , ' + space). Accented letters
        /// lose their accents, every other character becomes a space. Null gives an empty string.
        /// </summary>
        public static string DoSwiftConversion(this string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return string.Empty;
            }

            var result = new StringBuilder(value.Length);
            foreach (var c in value)
            {
                var baseCharacter = c.ToString().Normalize(NormalizationForm.FormD)[0];
                result.Append(SwiftCharacters.IndexOf(baseCharacter) >= 0 ? baseCharacter : ' ');
            }

            return result.ToString();
        }

        /// <summary>
        /// Keeps the characters Swiss payment files accept: Basic Latin (U+0020-U+007E), Latin-1
        /// Supplement (U+00A0-U+00FF), Latin Extended-A (U+0100-U+017F), Ș ș Ț ț (U+0218-U+021B)
        /// and the euro sign; every other character (line breaks, tabs...) becomes a space. Null
        /// gives an empty string.
        /// </summary>
        public static string DoSwitzerlandConversion(this string value)
        {
            if (string.IsNullOrEmpty(value))
            {
                return string.Empty;
            }

            var result = new StringBuilder(value.Length);
            foreach (var c in value)
            {
                var allowed = (c >= '\u0020' && c <= '\u007E') ||
                              (c >= '\u00A0' && c <= '\u017F') ||
                              (c >= '\u0218' && c <= '\u021B') ||
                              c == '\u20AC';
                result.Append(allowed ? c : ' ');
            }

            return result.ToString();
        }
    }
}
