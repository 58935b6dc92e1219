/*
 * Turns a PostalAddress into multi-line text: recipient lines, one street line, one postal code
 * and city line, and optionally the country, each appended as its own line and the whole result
 * trimmed. Format drives the flow, calling AppendRecipient for the recipient block,
 * IsHouseNumberBeforeStreet and IsCityBeforeZIP to choose ordering from static country-code sets,
 * and FormatZipAndCity to join the code and city. Null or empty parts are skipped rather than
 * written as blank lines.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Nortavex.Business.Common;

namespace Nortavex.Business
{
    public class PostalAddressFormatter : IPostalAddressFormatter
    {
        /// <summary>
        /// Country codes are matched without regard to case, so "us" and "US" both put the house
        /// number first.
        /// </summary>
        private static readonly HashSet<string> HouseNumberBeforeStreetCountryCodes = new HashSet<string>(new[] { "FR", "GB", "US" }, StringComparer.InvariantCultureIgnoreCase);
        private static readonly HashSet<string> CityBeforeZIPCountryCodes = new HashSet<string>(new[] { "US" }, StringComparer.InvariantCultureIgnoreCase);
        private static readonly Dictionary<string, int> LanguageNumberToCountryCode = new Dictionary<string, int>(StringComparer.InvariantCultureIgnoreCase)
        {
            { "DE", 2},
            { "AT", 2},
            { "LI", 2},
            { "FR", 3},
            { "IT", 5}
        };

        /// <summary>
        /// When isAppendCountry is set, the country name is written, or the country code if the
        /// name is empty, as the last line without a trailing line break.
        /// </summary>
        public virtual string Format(PostalAddress postalAddress, Boolean isAppendCountry)
        {
            var builder = new StringBuilder();

            AppendRecipient(postalAddress.Recipient, builder);

            string streetLine = string.Empty;
            // A P.O. Box replaces the whole street line, so house number and street are ignored
            // when one is present.
            if (!string.IsNullOrEmpty(postalAddress.POBox))
            {
                //P.O. Box is exclusive and takes priority over housenumber and street
                streetLine = postalAddress.POBox;
            }
            else if (!string.IsNullOrEmpty(postalAddress.HouseNumber))
            {
                //House Number must appear before or after the streetname depending on the country
                if (IsHouseNumberBeforeStreet(postalAddress))
                    streetLine = postalAddress.HouseNumber + " " + postalAddress.EffectiveStreet;
                else
                    streetLine = postalAddress.EffectiveStreet + " " + postalAddress.HouseNumber;
            }
            else
            {
                streetLine = postalAddress.EffectiveStreet;
            }
            if (!string.IsNullOrEmpty(streetLine))
                builder.AppendLine(streetLine);

            //some countries requires the different order for city and zipcode
            string result = string.Empty;
            // For example, with code US, postal code "12345" and city "Springfield", the line is
            // "Springfield 12345"; otherwise it is "12345 Springfield".
            if (IsCityBeforeZIP(postalAddress))
            {
                result = FormatZipAndCity(postalAddress.EffectiveCity, postalAddress.EffectivePostalCode);
            }
            else
            {
                result = FormatZipAndCity(postalAddress.EffectivePostalCode, postalAddress.EffectiveCity);
            }

            if (!string.IsNullOrEmpty(result))
                builder.AppendLine(result);

            if (isAppendCountry)
            {
                if (!string.IsNullOrEmpty(postalAddress.CountryName))
                    builder.Append(postalAddress.CountryName);
                else if (!string.IsNullOrEmpty(postalAddress.CountryCode))
                    builder.Append(postalAddress.CountryCode);
            }

            // Trim removes the line break left by the last AppendLine when no country follows.
            return builder.ToString().Trim();
        }

        /// <summary>
        /// Writes the recipient as its own lines; a null recipient writes nothing.
        /// </summary>
        protected static void AppendRecipient(PostalRecipient recipient, StringBuilder result)
        {
            if (recipient == null)
            {
                return;
            }

            List<String> lines = null;

            //Person
            if (string.IsNullOrEmpty(recipient.Company))
            {
                // For a person, the salutation sits on its own line above a name built from title
                // and name parts, with empty parts dropped before joining with spaces.
                String name = String.Join(" ", new[] { recipient.Title, recipient.FirstName, recipient.MiddleName, recipient.LastName }.Where(x => !String.IsNullOrEmpty(x)));
                lines = new List<string>
                {
                    recipient.AddressLine1,
                    recipient.AddressLine2,
                    recipient.Salutation,
                    name
                };
            }
            else //Company
            {
                // For a company, the company name comes first and the salutation is folded into
                // the name line instead of standing alone.
                String name = String.Join(" ", new[] { recipient.Salutation, recipient.Title, recipient.FirstName, recipient.MiddleName, recipient.LastName }.Where(x => !String.IsNullOrEmpty(x)));
                lines = new List<string>
                {
                    recipient.Company,
                    recipient.AddressLine1,
                    recipient.AddressLine2,
                    name
                };
            }

            foreach (var line in lines)
            {
                if (!string.IsNullOrEmpty(line))
                    result.AppendLine(line);
            }
        }

        protected static bool IsHouseNumberBeforeStreet(PostalAddress address)
        {
            // A missing country code falls back to street-then-number order.
            if (string.IsNullOrEmpty(address.CountryCode))
                return false;
            return HouseNumberBeforeStreetCountryCodes.Contains(address.CountryCode);
        }

        protected static bool IsCityBeforeZIP(PostalAddress address)
        {
            // A missing country code falls back to postal code before city.
            if (string.IsNullOrEmpty(address.CountryCode))
                return false;
            return CityBeforeZIPCountryCodes.Contains(address.CountryCode);
        }

        /// <summary>
        /// Returns an empty string when both items are empty, which makes Format skip that line.
        /// </summary>
        private string FormatZipAndCity(string firstItem, string secondItem)
        {
            var result = string.Empty;
            if (!string.IsNullOrEmpty(firstItem))
                result = firstItem + " ";
            if (!string.IsNullOrEmpty(secondItem))
                result += secondItem;

            return result;
        }


    }
}
