/*
 * Looks up a key without throwing: a null dictionary, an empty one or a missing key all yield the
 * default of TValue.
 */
using JetBrains.Annotations;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Connector.Portal.Extensions
{
    public static class DictionaryExtensions
    {
        public static TValue GetValueOrDefault<TKey, TValue>(this IDictionary<TKey, TValue> source, TKey key)
        {
            // The null check is what protects the caller; an empty dictionary would reach the same
            // default through TryGetValue.
            if (source == null || !source.Any())
            {
                return default(TValue);
            }

            if (source.TryGetValue(key, out var value))
            {
                return value;
            }

            return default(TValue);
        }
    }
}
