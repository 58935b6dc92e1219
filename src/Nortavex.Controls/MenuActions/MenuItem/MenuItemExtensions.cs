/*
 * Helpers over menu item trees. GetMenuActions filters out null, disabled and size -1 items.
 * GetItemsHashCode combines FullKey hashes over the filtered tree with XOR, so the same set of
 * items gives the same value in any order. FindMenuItem searches the tree by key, and
 * GetOrAddByKey returns a child or creates it. MoveItem reorders the entries of a group dictionary
 * by clearing it and adding them back, which depends on the dictionary keeping insertion order.
 */
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.BW2Client.Extensions.MenuActions;
using Nortavex.Utils;

namespace Nortavex.Controls.MenuActions.MenuItem
{

  public static class MenuItemExtensions
  {

    /// <summary>
    /// A null collection counts as having nothing disposed.
    /// </summary>
    public static bool IsAnyDisposed(this ICollection<OblaTec.BW2Browser.Tools.MenuItem> source)
    {
      if (source == null) return false;

      var hasDisposedItem = source.Any(item => item.IsMenuDisposed);
      return hasDisposedItem;
    }

    /// <summary>
    /// The result is the hash of the count, XORed with each item's recursive hash. Including the
    /// count separates collections that differ only in size. An empty collection gives 0.
    /// </summary>
    public static int GetItemsHashCode(this ICollection<OblaTec.BW2Browser.Tools.MenuItem> source)
    {
      if (source.IsEmpty()) return 0;

      var result = source.Count.GetHashCode();
      foreach (var item in source)
      {
        result ^= item.GetItemHashCode();
      }

      return result;
    }

    /// <summary>
    /// Filters lazily, so items are checked only as the caller enumerates them. Null, disabled and
    /// size -1 items are skipped.
    /// </summary>
    public static IEnumerable<OblaTec.BW2Browser.Tools.MenuItem> GetMenuActions(this IEnumerable<OblaTec.BW2Browser.Tools.MenuItem> source)
    {
      if (source == null) yield break;

      foreach (var item in source)
      {
        if (item == null || !item.Enabled || item.Size == -1) continue;

        yield return item;
      }
    }

    /// <summary>
    /// Hashes the item's FullKey and XORs in the hash of each child that passes GetMenuActions,
    /// going down through the whole subtree. Children that hash to 0 are left out.
    /// </summary>
    private static int GetItemHashCode(this OblaTec.BW2Browser.Tools.MenuItem source)
    {
      if (source == null) return 0;

      var result = source.FullKey.GetHashCode();
      var children = source.GetChildren().GetMenuActions();
      if (children.IsEmpty()) return result;

      foreach (var item in children)
      {
        var childHashCode = item.GetItemHashCode();
        if (childHashCode == 0) continue;

        result ^= childHashCode;
      }

      return result;
    }

    /// <summary>
    /// Depth-first search that returns the first match. Only children that pass GetMenuActions are
    /// searched, so a disabled branch is never entered. source must not be null.
    /// </summary>
    public static OblaTec.BW2Browser.Tools.MenuItem FindMenuItem(this IEnumerable<OblaTec.BW2Browser.Tools.MenuItem> source, string menuItemKey)
    {
      foreach (var item in source)
      {
        if (item.FullKey == menuItemKey)
          return item;

        var childMenuItem = item.GetChildren().GetMenuActions().FindMenuItem(menuItemKey);
        if (childMenuItem != null)
          return childMenuItem;
      }

      return null;
    }

    public static bool HasKey(this OblaTec.BW2Browser.Tools.MenuItem item, string key)
    {
      return item.get_KeyExists(key);
    }
    

    /// <summary>
    /// Returns the existing child for key, or adds one with captionKey and returns that.
    /// </summary>
    public static OblaTec.BW2Browser.Tools.MenuItem GetOrAddByKey(this OblaTec.BW2Browser.Tools.MenuItem item, string key, string captionKey)
    {
      if (!item.HasKey(key))
        return item.Add(key, captionKey);

      return item.get_Item(key);
    }

    /// <summary>
    /// Gives the key's position in the dictionary's enumeration order, or -1 if the key is absent.
    /// </summary>
    public static int GetIndexOfKey(this IDictionary<string, MenuActionsGroupInfo> items, string key)
    {
      return items.Keys.ToList().IndexOf(key);
    }

    public static void MoveItem(this IDictionary<string, MenuActionsGroupInfo> items, int fromIndex, int toIndex)
    {
      // Moving to the same index, or to or from an absent key (-1), leaves the dictionary
      // unchanged.
      if (fromIndex == toIndex || fromIndex == -1 || toIndex == -1) return;

      var allItems = items.ToDictionary(entry => entry.Key, entry => entry.Value);

      items.Clear();
      var sourceKey = allItems.Keys.ElementAt(fromIndex).ToString();
      var source = new KeyValuePair<string, MenuActionsGroupInfo>(sourceKey, allItems[sourceKey]);
      // After the source is removed, later positions shift down by one, so the source goes after
      // the entry just before the target. Example: moving index 1 to index 3 inserts after the
      // entry now at index 2; moving to index 0 puts the source first.
      toIndex--;

      allItems.Remove(sourceKey);
      if (toIndex == -1)
        items.Add(source.Key, source.Value);
      // index counts entries after the source was removed, and the source is added right after the
      // entry at toIndex. Example: A,B,C,D moving 3 to 1 removes D, toIndex becomes 0, and the
      // result is A,D,B,C.
      var index = 0;
      foreach (var item in allItems)
      {
        items.Add(item.Key, item.Value);
        if (index == toIndex)
          items.Add(source.Key, source.Value);

        index++;
      }

    }

  }

}
