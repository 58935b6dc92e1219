/*
 * Holds the named, ordered list of mapping items for one kind of record and keeps it free of
 * duplicate targets. The constructor rejects any two items that Match, that is, any two that write
 * the same destination properties. Merge overlays another mapping of the same name: each incoming
 * item replaces the single existing item it matches in place, or is appended when nothing matches.
 * The list passed to the constructor is kept as is, so Merge changes that same list instance.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    public class Mapping
    {
        protected static TraceSource ts = new TraceSource("Connectivity.EShop");

        private List<MappingItem> m_Items;

        public string Name { get; private set; }

        public T GetItem<T>() where T : MappingItem
        {
            // Only the exact runtime type counts, so a subclass of T is not returned. The first
            // match is returned, or null when none exists.
            return (T)Items.Where(x => x.GetType() == typeof(T)).FirstOrDefault();
        }

        public IEnumerable<MappingItem> Items
        {
            get { return m_Items; }
        }

        public Mapping(string name, List<MappingItem> items)
        {
            Name = name;

            m_Items = items;

            // Every pair is compared once. Items without destination properties never match, so
            // any number of them can coexist.
            for (int i = 0; i < m_Items.Count; i++)
            {
                for (int j = i + 1; j < m_Items.Count; j++)
                {
                    if (m_Items[i].Match(m_Items[j]))
                    {
                        throw new ArgumentException(string.Format("Duplicated items [{0}], [{1}] in [{2}]", items[i], items[j], Name));
                    }
                }
            }
        }

        public void Merge(Mapping other)
        {
            // The name comparison is case-sensitive, so "product" cannot be merged into "Product".
            if (string.Compare(Name, other.Name) != 0)
            {
                throw new ArgumentException(string.Format("Only mapping with equal names can be merged. Expected {0}, actual {1}", Name, other.Name));
            }

            foreach (var newItem in other.Items)
            {
                int matchedIndex = -1;

                for (int i = 0; i < m_Items.Count; i++)
                {
                    // item with the same destination properties is found
                    if (newItem.Match(m_Items[i]))
                    {
                        // A second match means the incoming item fits two existing items, so the
                        // merge stops instead of guessing which to replace.
                        if (matchedIndex >= 0)
                        {
                            throw new InvalidOperationException(string.Format("Mapping item [{0}] has multiple matches: [{1}], [{2}]", newItem, m_Items[matchedIndex], m_Items[i]));
                        }

                        matchedIndex = i;
                    }
                }

                // whether to replace the item or to add a new one
                if (matchedIndex >= 0)
                {
                    ts.TraceEvent(TraceEventType.Verbose, 0, "Replacing mapping item [{0}] with [{1}] at {2} in {3}", m_Items[matchedIndex], newItem, matchedIndex, Name);

                    // Replacing at the same index keeps the order in which items are executed.
                    m_Items[matchedIndex] = newItem;
                }
                else
                {
                    ts.TraceEvent(TraceEventType.Verbose, 0, "Adding mapping item [{0}] at {1} to {2}", newItem, m_Items.Count, Name);

                    // Items that match nothing, including every item without destination
                    // properties, go to the end of the list.
                    m_Items.Add(newItem);
                }
            }
        }
    }
}
