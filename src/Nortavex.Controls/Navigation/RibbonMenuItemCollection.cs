/*
 * Tracks the ribbon bar items created for menu items, keyed by root key plus menu item key. Its
 * three jobs are replacing stale items by version, re-sorting pages, groups and buttons to match
 * menu order, and persisting which items sit on the quick access toolbar. Add records each item
 * with the current version and a fresh sequence number. IncreaseVersion followed by
 * ReplaceMenuItem or Add marks items as current, and ClearByVersion then drops the rest.
 * ArrangeRibbonItemsByVersion orders the ribbon by sequence number. Removals and sorting
 * invalidate the key index, which Find rebuilds lazily. Toolbar keys are captured by
 * SynchronizeQuickAccessToolbarSettings and restored by Add when a matching item reappears.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon;
using DevExpress.XtraBars.Ribbon.ViewInfo;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Controls.Navigation
{
	/// <summary>
	/// Pairs a menu item with its bar item, plus the version and sequence number that
	/// RibbonMenuItemCollection uses for pruning and ordering.
	/// </summary>
	internal class RibbonMenuItem : IDisposable
	{
		private readonly string m_RootKey;
		private readonly string m_MenuItemKey;
		private BarItem m_BarItem;

		public string RootKey
		{
			get { return m_RootKey; }
		}
		public string MenuItemKey
		{
			get { return m_MenuItemKey; }
		}
		public OblaTec.BW2Browser.Tools.MenuItem MenuItem { get; set; }
		public OblaTec.BW2Browser.Tools.DropDownButtonMenuItem DropDownMenuItem { get; set; }
		public BarItem BarItem
		{
			get { return m_BarItem; }
		}
		public int Version { get; set; }
		public int AddSequenceNumber { get; set; }

		public RibbonMenuItem(string rootKey, OblaTec.BW2Browser.Tools.MenuItem mi, BarItem bi, int version, int addSequenceNumber)
		{
			m_RootKey = rootKey;
			MenuItem = mi;
			// The key is captured once, so it survives MenuItem being replaced or cleared in
			// Dispose. A null menu item gives a null key.
			m_MenuItemKey = mi?.Key;
			m_BarItem = bi;
			Version = version;
			AddSequenceNumber = addSequenceNumber;
		}

		public void Dispose()
		{
			MenuItem = null;

			// Links are removed from the front and disposed one by one until none remain. A null
			// link collection counts as empty. The item is then detached from its bar manager and
			// disposed.
			while ((m_BarItem.Links?.Count ?? 0) > 0)
			{
				var bil = m_BarItem.Links[0];
				m_BarItem.Links.Remove(bil);

				bil.Dispose();
			}

			m_BarItem.Manager?.Items?.Remove(BarItem);
			m_BarItem.Dispose();
			m_BarItem = null;
		}
	}

	internal class RibbonMenuItemCollection
	{
		private int m_Version;
		private RibbonControl m_RibbonControl;

		private List<RibbonMenuItem> m_RibbonMenuItems;
		/// <summary>
		/// Static, so sequence numbers are shared by every collection in the process. The
		/// pre-increment makes the first number 1.
		/// </summary>
		private static volatile int m_AddSequenceCounter = 0;

		/// <summary>
		/// Index which speed up seraching for RibbonMenuItem
		/// The key of the dictionary is RootKey + MenuLItemKey and value of dictionary is index into m_RibbonMenuItems collection
		/// </summary>
		private bool m_MenuKeyIndexInvalid;
		/// <summary>
		/// Maps RootKey + MenuItemKey to a position in m_RibbonMenuItems. Positions shift after
		/// removals and sorting, which is why those paths set m_MenuKeyIndexInvalid instead of
		/// editing the map.
		/// </summary>
		private Dictionary<string, int> m_MenuKeyIndex;

		private string m_MenuProviderQuickAccessToolbarPrefix;
		private bool m_LockQuickAccessToolbarKeys;
		/// <summary>
		/// Entries have the form prefix + RootKey + MenuItemKey. With the default prefix, root
		/// "main" and key "open" give "_mainopen".
		/// </summary>
		private HashSet<string> m_QuickAccessToolbarKeys;

		public RibbonMenuItemCollection(RibbonControl ribbonControl)
		{
			m_RibbonMenuItems = new List<RibbonMenuItem>();
			m_MenuKeyIndex = new Dictionary<string, int>();

			m_QuickAccessToolbarKeys = new HashSet<string>();
			m_MenuProviderQuickAccessToolbarPrefix = "_";

			m_RibbonControl = ribbonControl;
		}

		public void IncreaseVersion()
		{
			m_Version++;
		}

		public RibbonMenuItem Add(string rootKey, OblaTec.BW2Browser.Tools.MenuItem mi, BarItem bi)
		{
			// The new item is appended, so its index position is Count - 1.
			var ribbonMenuItem = new RibbonMenuItem(rootKey, mi, bi, m_Version, ++m_AddSequenceCounter);
			m_RibbonMenuItems.Add(ribbonMenuItem);
			AddIndex(ribbonMenuItem, m_RibbonMenuItems.Count - 1);

			var key = m_MenuProviderQuickAccessToolbarPrefix + ribbonMenuItem.RootKey + ribbonMenuItem.MenuItemKey;
			// A saved toolbar key re-adds the button to the quick access toolbar. The lock makes
			// SynchronizeQuickAccessToolbarSettings ignore the change this add triggers.
			if (m_QuickAccessToolbarKeys.Contains(key))
			{
				m_LockQuickAccessToolbarKeys = true;
				try
				{
					m_RibbonControl.Toolbar.ItemLinks.Add(bi);
				}
				finally
				{
					m_LockQuickAccessToolbarKeys = false;
				}
			}

			return ribbonMenuItem;
		}

		/// <summary>
		/// Replaces menu item and increases count so it can be placed to the end of ribbon on ArrangeRibbonItemsByVersion
		/// </summary>
		/// <param name="rootKey"></param>
		/// <param name="mi"></param>
		/// <returns></returns>
		public RibbonMenuItem ReplaceMenuItem(string rootKey, OblaTec.BW2Browser.Tools.MenuItem mi)
		{
			return ReplaceMenuItem(rootKey, mi, null);
		}

		/// <summary>
		/// Replaces menu item and increases count so it can be placed to the end of ribbon on ArrangeRibbonItemsByVersion
		/// </summary>
		/// <param name="rootKey"></param>
		/// <param name="mi"></param>
		/// <returns></returns>
		public RibbonMenuItem ReplaceMenuItem(string rootKey, OblaTec.BW2Browser.Tools.MenuItem mi, OblaTec.BW2Browser.Tools.DropDownButtonMenuItem miDropDown)
		{
			// Returns null when nothing matches. A match gets the current version, which protects
			// it from ClearByVersion. It also gets a new sequence number, which moves it after
			// earlier items when sorted.
			var ribbonMenuItem = Find(rootKey, mi);
			if (ribbonMenuItem != null)
			{
				ribbonMenuItem.MenuItem = mi;
				ribbonMenuItem.DropDownMenuItem = miDropDown;
				ribbonMenuItem.Version = m_Version;
				ribbonMenuItem.AddSequenceNumber = ++m_AddSequenceCounter;
			}

			return ribbonMenuItem;
		}

		public RibbonMenuItem Find(string rootKey, OblaTec.BW2Browser.Tools.MenuItem mi)
		{
			if (m_MenuKeyIndexInvalid)
			{
				RebuildIndex();
			}

			var key = rootKey + mi.Key;
			if (m_MenuKeyIndex.ContainsKey(key))
			{
				return m_RibbonMenuItems[m_MenuKeyIndex[key]];
			}

			return null;
		}

		public void Clear()
		{
			m_LockQuickAccessToolbarKeys = true;
			try
			{
				foreach (var ribbonMenuItem in m_RibbonMenuItems)
				{
					ribbonMenuItem.Dispose();
				}

				m_RibbonMenuItems.Clear();
				m_MenuKeyIndexInvalid = true;
			}
			finally
			{
				m_LockQuickAccessToolbarKeys = false;
			}
		}

		public void Clear(string rootKey)
		{
			m_LockQuickAccessToolbarKeys = true;
			try
			{
				// The index only advances when nothing was removed, because RemoveAt shifts the
				// next item into slot i.
				for (int i = 0; i < m_RibbonMenuItems.Count; )
				{
					if (string.CompareOrdinal(m_RibbonMenuItems[i].RootKey, rootKey) == 0)
					{
						m_RibbonMenuItems[i].Dispose();
						m_RibbonMenuItems.RemoveAt(i);
						m_MenuKeyIndexInvalid = true;
					}
					else
					{
						i++;
					}
				}
			}
			finally
			{
				m_LockQuickAccessToolbarKeys = false;
			}
		}

		public void ClearByVersion(string rootKey)
		{
			m_LockQuickAccessToolbarKeys = true;
			try
			{
				for (int i = 0; i < m_RibbonMenuItems.Count; )
				{
					// Example: items are added at version 3, and IncreaseVersion makes it 4. Item
					// A is replaced and is now version 4, while B stays at 3. ClearByVersion then
					// disposes only B. Other root keys are untouched.
					if (string.CompareOrdinal(m_RibbonMenuItems[i].RootKey, rootKey) == 0 && m_RibbonMenuItems[i].Version < m_Version)
					{
						m_RibbonMenuItems[i].Dispose();
						m_RibbonMenuItems.RemoveAt(i);
						m_MenuKeyIndexInvalid = true;
					}
					else
					{
						i++;
					}
				}
			}
			finally
			{
				m_LockQuickAccessToolbarKeys = false;
			}
		}

		public void ArrangeRibbonItemsByVersion()
		{
			// Bar items are sorted by page and page group.
			// Sort ribbon menu items by sequence number which represent position in menu and sort the pages and groups so that they conform it
			m_RibbonMenuItems.Sort(new ComparerByAddSequenceNumber());

			// Holds every page, group and bar item already put in place. Later items may only move
			// into slots held by objects not in this set.
			var processedPages = new HashSet<object>();

			foreach (var rmi in m_RibbonMenuItems)
			{
				// Only the first link is examined in this pass. An item whose first link is not in
				// a page group does not affect page order.
				var itemPageGroupLinks = rmi.BarItem.Links[0].Links as RibbonPageGroupItemLinkCollection;
				
				// Order of pages as defined by their add sequence number of menu items
				if (itemPageGroupLinks != null)
				{
					var itemPage = itemPageGroupLinks.PageGroup.Page;
					if (!processedPages.Contains(itemPage))
					{
						int i;
						// Scanning from the left, the page either stays where it is, when every
						// earlier page is already placed, or moves into the first unplaced slot.
						// Example: with [P1, P2, P3] and the first item on P2, P1 is unplaced, so
						// P2 moves to index 0.
						for (i = 0; i < m_RibbonControl.Pages.Count; i++)
						{
							if (ReferenceEquals(m_RibbonControl.Pages[i], itemPage))
							{
								break;
							}

							if (!processedPages.Contains(m_RibbonControl.Pages[i]))
							{
								ts.Verbose0("Swapping page {0} with page at {1}", itemPage.Name, i);
								m_RibbonControl.Pages.Remove(itemPage);
								m_RibbonControl.Pages.Insert(i, itemPage);
								break;
							}
						}

						// With five pages, reaching index 3 or beyond ends the whole page pass.
						if (i >= m_RibbonControl.Pages.Count - 2)
						{
							break; // We are done with ordering of pages, except the last two which are system pages
						}

						processedPages.Add(itemPage);
					}
				}
			}

			foreach (var rmi in m_RibbonMenuItems)
			{
				var itemPageGroupLinks = rmi.BarItem.Links[0].Links as RibbonPageGroupItemLinkCollection;
				// The second link is tried when the first is not in a page group, for example when
				// that link lives elsewhere.
				if (itemPageGroupLinks == null && rmi.BarItem.Links.Count > 1)
				{
					itemPageGroupLinks = rmi.BarItem.Links[1].Links as RibbonPageGroupItemLinkCollection;
				}
				
				// Order of items in their page group
				if (itemPageGroupLinks != null)
				{
					var itemPageGroup = itemPageGroupLinks.PageGroup;

					// Groups within the item's page are ordered the same way as pages: each group
					// moves into the first slot not held by an already placed group.
					if (!processedPages.Contains(itemPageGroup))
					{
						var pag = itemPageGroup.Page;
						for (var i = 0; i < pag.Groups.Count; i++)
						{
							if (ReferenceEquals(pag.Groups[i], itemPageGroup))
							{
								break;
							}

							if (!processedPages.Contains(pag.Groups[i]))
							{
								ts.Verbose0("Swapping group {0} with group at {1}", itemPageGroup.Name, i);
								pag.Groups.Remove(itemPageGroup);
								pag.Groups.Insert(i, itemPageGroup);
								break;
							}
						}

						processedPages.Add(itemPageGroup);
					}

					// The item is moved to the first position in its group not held by an already
					// placed item. Its own position counts as final if reached first.
					for (int i = 0; i < itemPageGroup.ItemLinks.Count; i++)
					{
						if (ReferenceEquals(itemPageGroup.ItemLinks[i].Item, rmi.BarItem))
						{
							break;
						}

						if (!processedPages.Contains(itemPageGroup.ItemLinks[i].Item))
						{
							ts.Verbose0("Swapping bar item {0} with item at {1}", rmi.BarItem.Name, i);
							itemPageGroupLinks.Remove(rmi.BarItem);
							itemPageGroupLinks.Insert(i, rmi.BarItem);
							break;
						}
					}

					processedPages.Add(rmi.BarItem);
				}
			}

			m_MenuKeyIndexInvalid = true; // This is more efficient for longer lists of RibbonMenuItems, comparing to update of index when items are changing
		}

		public RibbonMenuItem Find(BarItem bi)
		{
			foreach (var ribbonMenuItem in m_RibbonMenuItems)
			{
				if (ReferenceEquals(ribbonMenuItem.BarItem, bi))
				{
					return ribbonMenuItem;
				}
			}

			return null;
		}

		private void RebuildIndex()
		{
			m_MenuKeyIndex.Clear();

			for (int i = 0; i < m_RibbonMenuItems.Count; i++)
			{
				AddIndex(m_RibbonMenuItems[i], i);
			}

			m_MenuKeyIndexInvalid = false;
		}

		private void AddIndex(RibbonMenuItem item, int index)
		{
			// Duplicate keys keep the first index added. Later items with the same key are not
			// indexed.
			var key = item.RootKey + item.MenuItemKey;
			if (!m_MenuKeyIndex.ContainsKey(key))
			{
				m_MenuKeyIndex.Add(key, index);
			}
		}

		private class ComparerByAddSequenceNumber : IComparer<RibbonMenuItem>
		{
			public int Compare(RibbonMenuItem x, RibbonMenuItem y)
			{
				if (x.AddSequenceNumber < y.AddSequenceNumber)
				{
					return -1;
				}

				if (x.AddSequenceNumber > y.AddSequenceNumber)
				{
					return 1;
				}

				return 0;
			}
		}

		internal void SetMenuProviderQuickAccessToolbarPrefix(string prefix)
		{
			// A null or empty prefix gives "_". For example, "abc" becomes "abc_".
			m_MenuProviderQuickAccessToolbarPrefix = string.IsNullOrEmpty(prefix) ? "_" : prefix + "_";
		}

		internal void SynchronizeQuickAccessToolbarSettings()
		{
			// Toolbar links are gathered into keys, with unnamed items, items named starting
			// "MainTab" and untracked items skipped. New keys are added. Keys with the current
			// prefix that no longer appear on the toolbar are removed, while keys with other
			// prefixes are kept.
			if (!m_LockQuickAccessToolbarKeys)
			{
				var keys = new List<string>();

				foreach (BarItemLink barItemLink in m_RibbonControl.Toolbar.ItemLinks)
				{
					if (barItemLink.Item.Name != null && !barItemLink.Item.Name.StartsWith("MainTab", StringComparison.OrdinalIgnoreCase))
					{
						var ribbonMenuItem = Find(barItemLink.Item);

						if (ribbonMenuItem != null)
						{
							keys.Add(m_MenuProviderQuickAccessToolbarPrefix + ribbonMenuItem.RootKey + ribbonMenuItem.MenuItemKey);
						}
					}
				}

				foreach (var key in keys)
				{
					if (!m_QuickAccessToolbarKeys.Contains(key))
					{
						m_QuickAccessToolbarKeys.Add(key);
					}
				}

				foreach (var key in m_QuickAccessToolbarKeys.Where(s => s.StartsWith(m_MenuProviderQuickAccessToolbarPrefix)).ToArray())
				{
					if (!keys.Contains(key))
					{
						m_QuickAccessToolbarKeys.Remove(key);
					}
				}
			}
		}

		internal string SaveQuickAccessToolbarSettings()
		{
			ts.Verbose0("Saving quick access toolbar setting with {0} entries", m_QuickAccessToolbarKeys.Count);

			var sb = new StringBuilder();

			foreach (var key in m_QuickAccessToolbarKeys)
			{
				// Every key is followed by a semicolon, so two keys give "a;b;". An empty set
				// gives an empty string.
				sb.Append(key).Append(';');
			}

			return sb.ToString();
		}

		internal void LoadQuickAccessToolbarSettings(string settings)
		{
			// Null or empty settings leave the current keys as they are. Otherwise the set is
			// replaced, and empty entries from the split are dropped.
			if (!string.IsNullOrEmpty(settings))
			{
				m_QuickAccessToolbarKeys.Clear();

				foreach (var key in settings.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
				{
					m_QuickAccessToolbarKeys.Add(key);
				}

				ts.Verbose0("Loaded quick access toolbar setting with {0} entries", m_QuickAccessToolbarKeys.Count);
			}
		}

		private static TraceSource ts = new TraceSource("Client.Controls");
	}
}
