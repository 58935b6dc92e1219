/*
 * Builds an order-insensitive hash for a collection by XOR-ing its count with the hash of every
 * item.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.BW2Client.Extensions
{
    public static class CollectionExtensions
    {
        public static int? GetItemsHashCode<TItem>(this ICollection<TItem> items, Func<TItem, int> getItemHashCodeFunc)
        {
            if (items == null)
            {
                return null;
            }

            // Example: ints {3, 5} give 2 ^ 3 ^ 5 = 4; equal items cancel in pairs, so {7, 7}
            // gives 2.
            var result = (items.Count).GetHashCode();

            foreach (var item in items)
            {
                result = result ^ getItemHashCodeFunc(item);
            }

            return result;
        }

        public static int? GetItemsHashCode<TItem>(this ICollection<TItem> items)
        {
            // Null items contribute 0.
            return items.GetItemsHashCode(i => i?.GetHashCode() ?? 0);
        }
    }
}
