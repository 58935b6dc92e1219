/*
 * Copies one shop field into one business item property and converts the text to that property's
 * declared data type. Execute reads the field named by ShopName and falls back to DefaultValue
 * only when the field is null. It then hands the text to SetValue, which switches on the target
 * property's data type and parses with the invariant culture. Null or empty text, and the listed
 * all-zero strings on a date property, leave the property unchanged. Text that does not parse
 * raises an ArgumentException through AssertParseError.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;

using Nortavex.Connectivity.EShop.PhpepperShop;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    public class ImportProperty : PropertyMapping
    {
        /// <summary>
        /// Exact patterns a date must match, tried in order. HH is the 24-hour clock, and every
        /// part needs its full digit count, so a single-digit month or day fails.
        /// </summary>
        private static readonly string[] DateTimeFormats = new string[]
        {
            "yyyy-MM-dd HH:mm:ss",
            "yyyy-MM-dd HH:mm",
            "yyyy-MM-dd",
            "dd.MM.yyyy"
        };

        /// <summary>
        /// Texts that a date property accepts as "no date". They are compared exactly, so an
        /// all-zero value in any other layout still fails to parse and throws.
        /// </summary>
        private static readonly string[] EmptyTimeFormats = new string[]
        {
            "0000-00-00 00:00:00",
            "0000-00-00 00:00",
            "0000-00-00",
            "00.00.0000"
        };

        public override IEnumerable<string> DestinationProperties
        {
            get
            {
                // The single target property is what Match compares, so two import properties
                // aimed at the same PrimeName count as duplicates in one Mapping.
                return new[] { PrimeName };
            }
        }

        public override void Execute(BusinessItem bi, IShopData data, ExecutionContext context)
        {
            string value = data[ShopName];

            // Only null is replaced. An empty shop value keeps its emptiness, and SetValue then
            // writes nothing, so DefaultValue does not apply to empty strings.
            if (value == null && DefaultValue != null)
            {
                value = DefaultValue;
            }

            SetValue(bi, value, PrimeName);
        }

        /// <summary>
        /// Coverts a string that is defined in connector to a relevant data type
        /// and sets value on the BusinessItem
        /// </summary>
        /// <param name="bi">Business item for setting the value</param>
        /// <param name="value">String to convert</param>
        /// <param name="name">Name of the target property</param>
        protected void SetValue(BusinessItem bi, string value, string name)
        {
            // Null or empty input returns without touching the property, so any earlier value on
            // the business item stays in place.
            if (!string.IsNullOrEmpty(value))
            {
                BusinessProperty.BusinessPropertyDataTypeEnum dataType = bi.Properties[name].DataType;

                switch (dataType)
                {
                    case BusinessProperty.BusinessPropertyDataTypeEnum.tDate:

                        // The match is ordinal and whole-string, so "0000-00-00" is skipped but
                        // "0000-00-00 " with a trailing space goes on to parsing and throws.
                        if (EmptyTimeFormats.Any(x => string.Equals(x, value))) { break; }

                        DateTime result;

                        // DateTimeStyles.None allows no surrounding whitespace, and the resulting
                        // DateTime has an unspecified Kind, so no time zone conversion happens
                        // here.
                        if (!DateTime.TryParseExact(value, DateTimeFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, out result))
                        {
                            AssertParseError(value, name, typeof(DateTime));
                        }

                        // Reached only after a successful parse, because AssertParseError never
                        // returns.
                        bi.Properties[name].Value = result;

                        break;

                    case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal:

                        decimal Decimal;

                        // NumberStyles.Number with the invariant culture accepts a sign, a dot
                        // decimal point and comma group separators, so "1,234.50" becomes 1234.50.
                        if (!decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, out Decimal))
                        {
                            AssertParseError(value, name, typeof(decimal));
                        }

                        bi.Properties[name].Value = Decimal;

                        break;

                    case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger:

                        int Integer;

                        // NumberStyles.Integer allows surrounding whitespace and a leading sign
                        // but no group separators, so "1,000" fails and throws.
                        if (!int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out Integer))
                        {
                            AssertParseError(value, name, typeof(int));
                        }

                        bi.Properties[name].Value = Integer;

                        break;

                    case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean:

                        bool logical;

                        // bool.TryParse accepts only "true" or "false" in any letter case, with
                        // surrounding whitespace; "1", "0", "yes" and similar values throw.
                        if (!bool.TryParse(value, out logical))
                        {
                            AssertParseError(value, name, typeof(bool));
                        }

                        bi.Properties[name].Value = logical;

                        break;

                    default:

                        // Any other data type receives the raw text unchanged.
                        bi.Properties[name].Value = value;

                        break;
                }
            }
        }

        /// <summary>
        /// Always throws, so callers can assume the value was parsed once this returns. The message
        /// uses Type.Name: a bad integer "abc" for property X reads "Cannot convert value [abc] to
        /// Int32 for property [X]".
        /// </summary>
        private void AssertParseError(string value, string name, Type destinationType)
        {
            throw new ArgumentException(string.Format("Cannot convert value [{0}] to {1} for property [{2}]", value, destinationType.Name, name));
        }
    }
}
