/*
 * Splits a free-text street into a street name and a house number. When it cannot make a safe
 * split, it returns the whole normalized text as the street with an empty number. The input is
 * trimmed and runs of whitespace become single spaces. The first run of two or more letters and
 * the first digit then decide whether the number follows or precedes the name.
 * IsExistTheExtraNumber rejects extra numbers, and IsNotExistLostCharacters checks that no
 * non-space character was dropped.
 */
using System;
using System.Linq;
using System.Text.RegularExpressions;
using Nortavex.Utils;

namespace Nortavex.Business.Common
{
    public static class StreetAndHouseNameParser
    {

        public static (string StreetName, string HouseNumber) SplitHouseNumber(string street)
        {
            if (street == null)
            {
                throw new ArgumentNullException();
            }

            string migratedStreet = string.Empty;
            string migratedHouseNumber = string.Empty;

            street = street.Trim();
            // Collapsing whitespace to single spaces lets the later checks look only for ' '.
            street = Regex.Replace(street, @"\s+", " ");

            if (!street.Contains(' '))
            {
                return (street, string.Empty);
            }

            // A failed match has Index 0, so text with no run of two letters is handled as if the
            // letters started at the beginning.
            var streetLetters = Regex.Match(street, @"\p{L}{2,}");
            var streetDigits = Regex.Match(street, @"\d");

            if (string.IsNullOrEmpty(streetDigits.Value))
            {
                return (street, string.Empty);
            }

            // This is the number-after-name case. For "Main Street 12a", the street is "Main
            // Street " and the number is "12a".
            if(streetDigits.Index > streetLetters.Index && char.IsWhiteSpace(street[streetDigits.Index - 1]))
            {
                migratedStreet = street.Substring(0, streetDigits.Index);
                migratedHouseNumber = street.Substring(streetDigits.Index);

                // A further word after the number, as in "Main Street 12 Back", rejects the split.
                var lettersHouseNumber = Regex.Match(migratedHouseNumber, @"(?<=^|\s)\p{L}{2,}(?:\s\p{L}+)*");
                var digitsStreet = Regex.Match(migratedStreet, @"\d");

                if (!string.IsNullOrEmpty(lettersHouseNumber.Value) || !string.IsNullOrEmpty(digitsStreet.Value))
                {
                    return (street, string.Empty);
                }

                if(IsExistTheExtraNumber(migratedHouseNumber, migratedStreet))
                {
                    return (street, string.Empty);
                }
            }
            else
            {
                // Letters at the start with the digit not after a space, as in "Street12 x",
                // cannot be split.
                if (streetLetters.Index == 0)
                {
                    return (street, string.Empty);
                }

                migratedStreet = street.Substring(streetLetters.Index);
                // This is the number-before-name case. "12 Main Street" gives number "12" and
                // street "Main Street". The character just before the letters is dropped, on the
                // assumption that it is the space.
                migratedHouseNumber = street.Substring(0, streetLetters.Index - 1);

                if (IsExistTheExtraNumber(migratedHouseNumber, migratedStreet))
                {
                    return (street, string.Empty);
                }
            }

            // Catches a dropped non-space separator. For "12,Main St", 9 original characters
            // compare with 6 + 2 = 8, so the text is not split.
            if(IsNotExistLostCharacters(street, migratedStreet, migratedHouseNumber))
            {
                // Stray commas at either end are removed, so "Main Street, 12" gives "Main Street"
                // and "12".
                migratedStreet = migratedStreet.Trim().TrimStart(',').TrimEnd(',').Trim();
                migratedHouseNumber = migratedHouseNumber.Trim().TrimStart(',').TrimEnd(',').Trim();

                return (migratedStreet, migratedHouseNumber);
            }

            return (street, string.Empty);
        }

        private static bool IsNotExistLostCharacters(string street, string migratedStreet, string migratedHouseNumber)
        {
            // Only ' ' is excluded, which is enough because all whitespace was already collapsed
            // to ' '.
            var originalStreetCharsCount = street.Count(c => c != ' '); /// Not whitespace chars
            var migratedStreetCharsCount = migratedStreet.Count(c => c != ' ');
            var migratedHouseNumberCharsCount = migratedHouseNumber.Count(c => c != ' ');

            if (originalStreetCharsCount != migratedStreetCharsCount + migratedHouseNumberCharsCount)
            {
                return false;
            }

            return true;
        }

        private static bool IsExistTheExtraNumber(string houseNumber, string street)
        {
            // A digit after the first space in the number part, as in "12 14", marks a second
            // number.
            var firstWhitespace = houseNumber.IndexOf(' ');
            if(firstWhitespace != -1)
            {
                var digitsHouseNumber = Regex.Match(houseNumber.Substring(firstWhitespace), @"\d");
                if (!string.IsNullOrEmpty(digitsHouseNumber.Value))
                {
                    return true;
                }
            }

            var digitsStreet = Regex.Match(street, @"\d");
            if (!string.IsNullOrEmpty(digitsStreet.Value))
            {
                return true;
            }

            return false;
        }
    }
}
