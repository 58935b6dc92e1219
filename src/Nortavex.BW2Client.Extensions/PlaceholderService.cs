/*
 * Replaces [{key}] placeholders in text with values from a dictionary set by Init, formats them
 * with the given format provider, and can convert the result to a date or a decimal. Init must run
 * before any replacement, and the key-not-found option decides whether missing keys throw, vanish
 * or stay as placeholders.
 */
using OblaTec.BW2Browser;
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions
{
    public class PlaceholderService : IPlaceholderService
    {
        private const string PlaceholderStart = "[{";

        private const string PlaceholderEnd = "}]";

        private IDictionary<string, object> data;

        private IFormatProvider formatProvider;

        private PlaceholderReplacementKeyNotFoundOption keyNotFoundOption;

        public bool ContainsPlaceholders(string expression)
        {
            if (string.IsNullOrEmpty(expression))
            {
                return false;
            }

            int startIndex = expression.IndexOf(PlaceholderStart);
            if (startIndex < 0)
            {
                return false;
            }

            // Only checks that an end marker follows the first start marker, e.g. "a [{b}]" gives
            // true and "a [{b" gives false.
            return expression.IndexOf(PlaceholderEnd, startIndex) > startIndex;
        }

        public void Init(IDictionary<string, object> data, IFormatProvider formatProvider)
        {
            // By default a missing key throws.
            Init(data, formatProvider, PlaceholderReplacementKeyNotFoundOption.Error);
        }

        public void Init(IDictionary<string, object> data, IFormatProvider formatProvider, PlaceholderReplacementKeyNotFoundOption keyNotFoundOption)
        {
            this.data = data;
            this.formatProvider = formatProvider;
            this.keyNotFoundOption = keyNotFoundOption;
        }

        public DateTime ReplaceAsDateTime(string expression)
        {
            // Parses the replaced text with the same provider that formatted the values.
            return Convert.ToDateTime(ReplaceAsString(expression), formatProvider);
        }

        public decimal ReplaceAsDecimal(string expression)
        {
            return Convert.ToDecimal(ReplaceAsString(expression), formatProvider);
        }

        public string ReplaceAsString(string expression)
        {
            if (expression.IsEmpty())
            {
                return expression;
            }

            // Splitting on both markers puts text at even indices and keys at odd ones, e.g. "Hi
            // [{Name}]!" gives ["Hi ", "Name", "!"].
            string[] parts = expression.Split(new[] { PlaceholderStart, PlaceholderEnd }, StringSplitOptions.None);

            // At least a placeholder can exists
            if (parts.Length < 3 || parts.Length % 2 == 0)
            {
                // Fewer than three parts means no marker at all; an even count means an odd number
                // of markers, e.g. "a [{b", so the text is returned untouched.
                return expression;
            }

            // Only the marker count is checked, so parts pair up by position: every odd part is
            // taken as a key, whichever marker surrounds it.
            return string.Join(
                string.Empty,
                parts.Select((item, index) => index % 2 != 0 ? GetReplacementData(item) : item));
        }

        private string GetReplacementData(string key)
        {
            if (!data.TryGetValue(key, out object value))
            {
                if (keyNotFoundOption == PlaceholderReplacementKeyNotFoundOption.RemovePlaceholder)
                {
                    return string.Empty;
                }
                else if (keyNotFoundOption == PlaceholderReplacementKeyNotFoundOption.KeepPlaceholder)
                {
                    // Rebuilds the original placeholder text so it survives unchanged.
                    return PlaceholderStart + key + PlaceholderEnd;
                }

                throw new KeyNotFoundException($"The replacement data don't contain key: '{key}'");
            }

            // Values are formatted with the provider from Init, and a null value yields an empty
            // string.
            return Convert.ToString(value, formatProvider);
        }
    }
}
