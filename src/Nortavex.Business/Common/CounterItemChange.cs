/*
 * An immutable holder that pairs a key, a BusinessItemCountInfo and the ItemEventArgs of one item
 * change, all set once in the constructor.
 */
using OblaTec.BW2Browser;

namespace Nortavex.Business.Common
{
    internal class CounterItemChange
    {
        public object Key { get; }
        public BusinessItemCountInfo ViewKey { get; }
        public ItemEventArgs ItemEventArgs { get; }

        public CounterItemChange(object key, BusinessItemCountInfo viewKey, ItemEventArgs itemEventArgs)
        {
            Key = key;
            ViewKey = viewKey;
            ItemEventArgs = itemEventArgs;
        }
    }
}
