/*
 * Collects named values for template placeholders. Each is stored as its raw value plus, for most
 * overloads, text already formatted with the constructor's culture or HTML-encoded. The template
 * service reads entries back through ContainsKey, TryGetValueAsId, TryGetValue and
 * TryGetValueAsString, preferring the stored text and otherwise formatting the raw value itself.
 * Adding a name twice overwrites the earlier entry. Id entries are a separate kind, rendered as
 * business item text instead of the number.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Web;
using JetBrains.Annotations;


namespace Nortavex.Business.Common.HtmlTemplates
{
    public class Replacements
    {
        private readonly Dictionary<string, Replacement> replacements;
        private readonly CultureInfo cultureInfo;

        public Replacements([NotNull] CultureInfo cultureInfo)
        {
            replacements = new Dictionary<string, Replacement>();
            this.cultureInfo = cultureInfo;
        }

        public void AddDateTime(string name, DateTime value)
        {
            // Joins the long date pattern D and the short time pattern t with a space. The raw
            // DateTime stays available for a [{key:format}] override.
            replacements[name] = new Replacement(value, value.ToString("D", cultureInfo) + " " + value.ToString("t", cultureInfo));
        }

        public void AddTime(string name, DateTime value)
        {
            replacements[name] = new Replacement(value, value.ToString("t", cultureInfo));
        }

        public void AddDate(string name, DateTime value)
        {
            replacements[name] = new Replacement(value, value.ToString("D", cultureInfo));
        }

        public void AddDateDayOfMonthYear(string name, DateTime value)
        {
            // M is the culture's month-day pattern; the year is appended separately with yyyy
            // after a space.
            replacements[name] = new Replacement(value, value.ToString("M", cultureInfo) + " " + value.ToString("yyyy"));
        }

        /// <summary>
        /// No text is stored, so the service formats the value with its own culture. A string
        /// passed here as object is not HTML-encoded.
        /// </summary>
        public void Add(string name, object value)
        {
            replacements[name] = new Replacement(value);
        }

        /// <summary>
        /// CreateId rejects zero.
        /// </summary>
        public void AddId(string name, long value)
        {
            replacements[name] = Replacement.CreateId(value);
        }

        public void Add(string name, int value)
        {
            replacements[name] = new Replacement(value);
        }

        public void Add(string name, long value)
        {
            replacements[name] = new Replacement(value);
        }

        /// <summary>
        /// F2 always gives two decimals without grouping, e.g. 1234.5 becomes 1234.50 in en-US.
        /// AddAmount below adds group separators, giving 1,234.50.
        /// </summary>
        public void Add(string name, decimal value)
        {
            replacements[name] = new Replacement(value, value.ToString("F2", cultureInfo));
        }

        internal void AddAmount(string name, decimal value)
        {
            replacements[name] = new Replacement(value, value.ToString("#,##0.00", cultureInfo));
        }

        public void Add(string name, string value)
        {
            // HTML-encodes first, then turns CRLF and then LF into <br/>. This order makes a CRLF
            // one break rather than a stray CR plus a break. A null value becomes empty.
            replacements[name] = new Replacement(HttpUtility.HtmlEncode(value ?? string.Empty).Replace("\r\n", "<br/>").Replace("\n", "<br/>"));
        }

        public void AddRaw(string name, string value)
        {
            // Stored unencoded, so the value can carry markup into the template.
            replacements[name] = new Replacement(value);
        }

        public bool TryGetValue(string key, out object value)
        {
            if (replacements.TryGetValue(key, out var replacement))
            {
                value = replacement.Value;
                return true;
            }

            value = null;
            return false;
        }

        /// <summary>
        /// Returns false when the key exists but has no stored text, which lets the caller fall
        /// back to the raw value.
        /// </summary>
        public bool TryGetValueAsString(string key, out string value)
        {
            if (replacements.TryGetValue(key, out var replacement))
            {
                value = replacement.ValueAsString;
                return value != null;
            }

            value = null;
            return false;
        }

        public bool TryGetValueAsId(string name, out long value)
        {
            value = 0L;

            if (!replacements.TryGetValue(name, out var replacement))
            {
                return false;
            }

            if (replacement.ReplacementType == ReplacementType.Id)
            {
                // Only CreateId sets the Id kind, and it stores a boxed long, so this unboxing
                // cast matches.
                value = (long)replacement.Value;
                return true;
            }

            return false;
        }

        public bool ContainsKey(string key)
        {
            return replacements.ContainsKey(key);
        }

        private enum ReplacementType
        {
            None,
            Id
        }

        /// <summary>
        /// Pairs the raw value with optional prepared text and a kind flag; all fields are
        /// readonly.
        /// </summary>
        private class Replacement
        {
            public readonly ReplacementType ReplacementType;
            public readonly object Value;
            public readonly string ValueAsString;

            /// <summary>
            /// A string serves as its own text, so TryGetValueAsString finds it.
            /// </summary>
            public Replacement([NotNull] string value)
                : this(value, value)
            {
            }

            public Replacement(object value)
                : this(value, null)
            {
            }

            public Replacement(object value, string valueAsString)
                : this(value, ReplacementType.None, valueAsString)
            {
            }

            private Replacement(object value, ReplacementType replacementType, string valueAsString)
            {
                Value = value;
                ReplacementType = replacementType;
                ValueAsString = valueAsString;
            }

            [NotNull, Pure]
            public static Replacement CreateId(long id)
            {
                // Rejecting zero means a present Id entry never yields zero from TryGetValueAsId.
                if (id == 0)
                {
                    throw new ArgumentException(nameof(id));
                }

                return new Replacement(id, ReplacementType.Id, null);
            }
        }
    }
}
