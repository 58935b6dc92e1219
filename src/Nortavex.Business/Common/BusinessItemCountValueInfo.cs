/*
 * Keeps a thread-safe set of distinct item IDs, together with a column name and a count that can
 * be overridden by an explicit value.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;

namespace Nortavex.Business.Common
{
    internal class BusinessItemCountValueInfo
    {
        /// <summary>
        /// This is used as a set: only the keys matter and the byte value is a placeholder, so
        /// adding the same ID twice leaves one entry.
        /// </summary>
        private readonly ConcurrentDictionary<long, byte> itemIds = new ConcurrentDictionary<long, byte>();
        private int? count;

        public string ColumnIdName { get; set; }

        public int Count
        {
            // An explicitly set Count is reported instead of the set size until the next Add
            // clears it; Remove and Clear leave it as it is.
            get => count ?? itemIds.Count;
            set => count = value;
        }

        public IEnumerable<long> ItemIds => itemIds.Keys;

        public bool Contains(long itemId)
        {
            return itemIds.ContainsKey(itemId);
        }

        public void Add(long itemId)
        {
            itemIds.TryAdd(itemId, 0);
            if (count != null)
            {
                count = null;
            }
        }

        public void Remove(long itemId)
        {
            itemIds.TryRemove(itemId, out var _);
        }

        public void AddRange(IEnumerable<long> itemIds)
        {
            foreach (var itemId in itemIds)
            {
                Add(itemId);
            }
        }

        public void Clear()
        {
            itemIds.Clear();
        }
    }
}
