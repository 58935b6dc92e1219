/*
 * Key-based helpers on the browser's MenuItem. GetOrAddByKey returns the child under the key if it
 * exists and adds one otherwise, so repeated calls reuse it.
 */
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Controls.Extensions
{
    public static class MenuItemExtensions
    {
        public static bool HasKey(this MenuItem item, string key)
        {
            return item.get_KeyExists(key);
        }

        public static MenuItem GetOrAddByKey(this MenuItem item, string key, string captionKey)
        {
            return HasKey(item, key) ? item.get_Item(key) : item.Add(key, captionKey);
        }
    }
}
