/*
 * Resolves a long setting that is either fixed or taken from a placeholder. GetValue prefers the
 * fixed value, then asks the given service to replace the placeholder, then parses the resulting
 * text.
 */
using System;

using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.Activities.Generation.Common
{
    public class PlaceholderConfigurableField
    {
        public string Placeholder { get; private set; }
        public long ExactValue { get; private set; }

        public PlaceholderConfigurableField(string placeholder, long exactValue)
        {
            this.Placeholder = placeholder;
            this.ExactValue = exactValue;
        }

        public long GetValue(IPlaceholderService placeHolderService)
        {
            // A nonzero exact value wins and zero counts as unset, so a field built with ("X", 0)
            // goes on to resolve the placeholder.
            if (this.ExactValue != 0)
            {
                return this.ExactValue;
            }

            if (string.IsNullOrEmpty(this.Placeholder))
            {
                return 0;
            }

            var stringValue = placeHolderService.ReplaceAsString(this.Placeholder);
            if (string.IsNullOrEmpty(stringValue))
            {
                return 0;
            }

            long longValue;
            // An empty replacement gives 0, but text that is not a whole number, such as "12.5",
            // throws instead of returning 0.
            if (!long.TryParse(stringValue, out longValue))
            {
                throw new InvalidOperationException($"Failed to parse replacement [{stringValue}] for placeholder [{this.Placeholder}] to long");
            }

            return longValue;
        }
    }
}
