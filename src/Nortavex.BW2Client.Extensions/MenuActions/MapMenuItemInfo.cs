using OblaTec.BW2Browser.Tools;
using Nortavex.Utils;
using System;
using System.Linq;

namespace Nortavex.BW2Client.Extensions.MenuActions
{
    /// <summary>
    /// data that we will automatically read from menuItem
    /// RibbonProperties
    /// Format: [property=<value>] and separator is [;]
    /// Example: page=SubTypes;pageText=SubTypes;group=Wedding;groupText=My Wedding
    /// </summary>
    class MapMenuItemInfo
    {
        /// <summary>
        /// ctor
        /// </summary>
        /// <param name="menuItem"></param>
        public MapMenuItemInfo(MenuItem menuItem)
        {
            // Without a RibbonProperties entry, or when it omits page/pageText, the item lands on
            // the "main" page captioned "Home".
            PageName = "main";  // default
            PageText = "Home";
            var info = menuItem["RibbonProperties"] as string;
            // An absent entry gives null here, so the emptiness check covers both a missing key
            // and an empty string.
            if (info.IsEmpty()) return;
            // Matching is by prefix, in this order, so a key written as "pageText" never reaches
            // the "page=" branch: "page=" needs '=' right after "page". Empty segments such as a
            // trailing ';' are dropped.
            foreach (var property in info.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                if (property.StartsWith("page=", StringComparison.OrdinalIgnoreCase))
                {
                    // Substring(5) skips "page=", so "page=SubTypes" gives "SubTypes".
                    PageName = property.Substring(5);
                }
                else if (property.StartsWith("pageText=", StringComparison.OrdinalIgnoreCase))
                {
                    // Substring(9) skips "pageText=", so "pageText=My Page" gives "My Page".
                    PageText = property.Substring(9);
                }
                else if (property.StartsWith("group=", StringComparison.OrdinalIgnoreCase))
                {
                    GroupName = property.Substring(6);
                }
                else if (property.StartsWith("groupText=", StringComparison.OrdinalIgnoreCase))
                {
                    GroupText = property.Substring(10);
                }
                else if (property.StartsWith("minimize", StringComparison.OrdinalIgnoreCase))
                {
                    // Only the key matters: "minimize=0" and "minimize=1" both set false. When the
                    // key is absent the value stays null.
                    AllowMinimize = false;
                }
                else if (property.StartsWith("reduce", StringComparison.OrdinalIgnoreCase))
                {
                    // As with minimize, any "reduce..." segment sets false whatever its value.
                    AllowReduce = false;
                }
            }
        }

        /// <summary>
        /// name of page from 'page' property
        /// </summary>
        public string PageName { get; }

        /// <summary>
        /// text of page from 'pageText' property
        /// </summary>
        public string PageText { get; }

        /// <summary>
        /// name of group from 'group' property
        /// </summary>
        public string GroupName { get; }

        /// <summary>
        /// text of group from 'groupText' property
        /// </summary>
        public string GroupText { get; }

        /// <summary>
        /// The value of 'minimize' property
        /// </summary>
        public bool? AllowMinimize { get; }

        public bool? AllowReduce { get; set; }

    }
}
