/*
 * Parses a menu item's "RibbonProperties" string once, in the constructor, into read-only page,
 * group and collapse settings that the ribbon builders use to place the item. Both static helpers
 * apply the same non-empty-string test, so HasRibbonHints is true exactly when GetRibbonHints
 * returns an instance rather than null. Each token is tried against a fixed order of prefixes, and
 * unrecognized tokens are ignored.
 */
using System;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Controls.Navigation
{
	/// <summary>
	/// Placement hints read from a menu item's "RibbonProperties" custom data, a ';'-separated list
	/// such as "page=edit;group=tools;minimize".
	/// </summary>
	internal class MenuItemRibbonHints
    {
        /// <summary>
        /// Name and text values stay null unless a matching token appears, and every field is set
        /// only by the constructor.
        /// </summary>
        private readonly string m_PageName;
        public string PageName { get { return m_PageName; } }
        private readonly string m_PageText;
        public string PageText { get { return m_PageText; } }
        private readonly string m_PageGroupName;
        public string PageGroupName { get { return m_PageGroupName; } }
        private readonly string m_PageGroupText;
        public string PageGroupText { get { return m_PageGroupText; } }
        private readonly bool m_AllowMinimize;
        public bool AllowMinimize { get { return m_AllowMinimize; } }
        private readonly bool m_AllowReduce;
        public bool AllowReduce { get { return m_AllowReduce; } }

        // Methods
        // Public methods
        public MenuItemRibbonHints(MenuItem mi)
        {
            // Both flags start true and a token can only turn them off, so data without "minimize"
            // or "reduce" leaves the group free to collapse.
            m_AllowMinimize = true;
            m_AllowReduce = true;
            string customData = mi["RibbonProperties"] as string;
            if (!string.IsNullOrEmpty(customData))
            {
                // Empty segments from doubled or trailing ';' are dropped; a repeated key keeps
                // its last value.
                foreach (string token in customData.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    // Prefixes are matched case-insensitively; the substring offset equals the
                    // prefix length, so "page=x" yields "x" and "page=" yields an empty name.
                    if (token.StartsWith("page=", StringComparison.OrdinalIgnoreCase))
                    {
                        m_PageName = token.Substring(5);
                    }
                    else if (token.StartsWith("pageText=", StringComparison.OrdinalIgnoreCase))
                    {
                        // A "pageText=" token never matches the earlier "page=" test, because its
                        // fifth character is 'T' rather than '='.
                        m_PageText = token.Substring(9);
                    }
                    else if (token.StartsWith("group=", StringComparison.OrdinalIgnoreCase))
                    {
                        m_PageGroupName = token.Substring(6);
                    }
                    else if (token.StartsWith("groupText=", StringComparison.OrdinalIgnoreCase))
                    {
                        m_PageGroupText = token.Substring(10);
                    }
                    else if (token.StartsWith("minimize", StringComparison.OrdinalIgnoreCase))
                    {
                        // Matching is by prefix, so any token beginning with "minimize", such as
                        // "minimized", also clears the flag.
                        m_AllowMinimize = false;
                    }
                    else if (token.StartsWith("reduce", StringComparison.OrdinalIgnoreCase))
                    {
                        m_AllowReduce = false;
                    }
                }
            }
        }

        // Static methods
        public static MenuItemRibbonHints GetRibbonHints(MenuItem mi)
        {
            // A value that is not a string or is empty yields null, while data holding only
            // unknown tokens still yields an instance with all names null.
            string customData = mi["RibbonProperties"] as string;
            if (!string.IsNullOrEmpty(customData))
            {
                return new MenuItemRibbonHints(mi);
            }
            return null;
        }
        public static bool HasRibbonHints(MenuItem mi)
        {
            string customData = mi["RibbonProperties"] as string;
            return !string.IsNullOrEmpty(customData);
        }
    }
}
