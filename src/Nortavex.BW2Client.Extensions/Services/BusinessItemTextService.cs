/*
 * Resolves display text for item ids, either by a named item cache format or by a template with
 * [{Field}] placeholders. Named formats read the portal cache for cached items and otherwise query
 * tbw2ItemCache. Templates try the cache, then a query built from the placeholder field names, and
 * reject results that are still unresolved. When nothing resolves, the id is returned as text,
 * except id 0, which gives an empty string.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlTypes;
using System.Diagnostics;
using System.Linq;
using System.Text.RegularExpressions;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Utils;

namespace Nortavex.BW2Client.Extensions.Services;

public class BusinessItemTextService : IBusinessItemTextService
{
	private static readonly TraceSource trace = new TraceSource("LegacyTraceSource");
	private readonly Portal portal;

	/// <summary>
	/// Captures the name inside [{...}], allowing letters, digits, underscores and commas, so
	/// [{Contact_Name}] yields Contact_Name.
	/// </summary>
	private static readonly Regex formatPlaceholderPattern = new Regex(@"\[{([A-Z,a-z,0-9,_]+)}\]", RegexOptions.Compiled);

	private const string FieldNameForId = "ItemCache_Item_ID";

	/// <summary>
	/// Maps each named format to its tbw2ItemCache column, used both in the SQL and when reading
	/// rows. A format missing here makes the indexer throw KeyNotFoundException.
	/// </summary>
	private static readonly IDictionary<ItemCacheFormat, string> itemCacheFormats = new Dictionary<ItemCacheFormat, string>
	{
		{
			ItemCacheFormat.Short,
			"ItemCache_Short"
		},
		{
			ItemCacheFormat.Medium,
			"ItemCache_Medium"
		},
		{
			ItemCacheFormat.Long,
			"ItemCache_Long"
		},
		{
			ItemCacheFormat.PictureKey,
			"ItemCache_PictureKey"
		}
	};

	public BusinessItemTextService(Portal portal)
	{
		this.portal = portal;
	}

	public string GetText(long id, ItemCacheFormat cacheFormat = ItemCacheFormat.Medium)
	{
		return GetText(id, cacheFormat, portal.User.CurrentLanguageNumber);
	}

	public string GetText(long id, string format)
	{
		return GetText(id, format, portal.User.CurrentLanguageNumber);
	}

	/// <summary>
	/// An uncached item triggers a single-id item cache query. An id not found there is returned as
	/// its own digits, so 123 gives "123".
	/// </summary>
	public string GetText(long id, ItemCacheFormat cacheFormat, int languageNumber)
	{
		if (id == 0L)
		{
			return string.Empty;
		}
		if (portal.Cache.IsCached(id))
		{
			return portal.Cache.GetItemText(languageNumber, id, cacheFormat.ToString());
		}
		if (GetFromItemCacheTable(new long[1] { id }, cacheFormat, languageNumber).TryGetValue(id, out var value))
		{
			return value;
		}
		return id.ToString();
	}

	public string GetText(long id, string format, int languageNumber)
	{
		if (id == 0L)
		{
			return string.Empty;
		}
		// A format naming an ItemCacheFormat member, in any case, takes the named path;
		// Enum.TryParse also accepts numeric strings such as "1". Anything else is treated as a
		// placeholder template.
		if (Enum.TryParse<ItemCacheFormat>(format, ignoreCase: true, out var result))
		{
			return GetText(id, result, languageNumber);
		}
		if (portal.Cache.IsCached(id))
		{
			string itemText = portal.Cache.GetItemText(languageNumber, id, format);
			if (IsGetItemTextSuccessful(id, format, itemText))
			{
				return itemText;
			}
		}
		string itemTextFromDatabase = GetItemTextFromDatabase(id, format, languageNumber);
		if (IsGetItemTextSuccessful(id, format, itemTextFromDatabase))
		{
			return itemTextFromDatabase;
		}
		trace.Information0($"Text cannot be retrieved for {id} {format}");
		return id.ToString();
	}

	public IDictionary<long, string> GetItemsText(IEnumerable<long> ids, ItemCacheFormat cacheFormat)
	{
		// Zeros and duplicates are dropped, so dictionary.Add cannot meet a repeated key.
		ids = (from i in ids
			where i != 0
			select i).Distinct().ToList();
		Dictionary<long, string> dictionary = new Dictionary<long, string>();
		if (!ids.Any())
		{
			return dictionary;
		}
		int currentLanguageNumber = portal.User.CurrentLanguageNumber;
		foreach (long item in ids)
		{
			if (portal.Cache.IsCached(item))
			{
				dictionary.Add(item, portal.Cache.GetItemText(currentLanguageNumber, item, cacheFormat.ToString()));
			}
		}
		// Uncached ids go to one batched item cache query. Ids found in neither place are left out
		// of the result rather than mapped to their own text.
		List<long> missingIds = ids.Except(dictionary.Keys).ToList();
		if (missingIds.Any())
		{
			foreach (KeyValuePair<long, string> entry in GetFromItemCacheTable(missingIds, cacheFormat, currentLanguageNumber))
			{
				dictionary[entry.Key] = entry.Value;
			}
		}
		return dictionary;
	}

	/// <summary>
	/// Rejects text equal to the id or to the unchanged format, and text still holding both [{ and
	/// }], which marks unresolved placeholders. For id 42, a result of "42" fails.
	/// </summary>
	private static bool IsGetItemTextSuccessful(long id, string format, string cachedText)
	{
		if (string.Equals(id.ToString(), cachedText) || string.Equals(format, cachedText))
		{
			return false;
		}
		if (cachedText.Contains("[{") && cachedText.Contains("}]"))
		{
			return false;
		}
		return true;
	}

	private IReadOnlyDictionary<long, string> GetFromItemCacheTable(IEnumerable<long> ids, ItemCacheFormat cacheFormat, int languageNumber)
	{
		Dictionary<long, string> dictionary = new Dictionary<long, string>();
		IEnumerable<ITableRow> tableRows = DataTableProviderHelper.GetTableRows(portal.GetTableNoCacheUpdate(GetSql(ids, cacheFormat, languageNumber)));
		string formatColumnName = itemCacheFormats[cacheFormat];
		if (tableRows.Any())
		{
			dictionary = tableRows.Select((ITableRow s) => new KeyValuePair<long, string>(Convert.ToInt64(s["ItemCache_Item_ID"]), s[formatColumnName]?.ToString())).ToDictionary((KeyValuePair<long, string> k) => k.Key, (KeyValuePair<long, string> v) => v.Value);
		}
		return dictionary;
	}

	private static string GetSql(IEnumerable<long> ids, ItemCacheFormat cacheFormat, int languageNumber)
	{
		// The ids go in as an XML list and the language as two digits, so 7 becomes "07". isnull
		// prefers the language row's value and falls back to the language 00 row; items lacking a
		// 00 row are not returned.
		return string.Format("\r\n                        declare @ItemsXml xml = cast('{0}' as xml)\r\n                        declare @LanguageCode varchar(2) = '{1}'\r\n\r\n                        declare @Items table(ID int)\r\n                        insert into @Items\r\n                        select\r\n                            ID = x.value('@ID', 'int')\r\n                        from @ItemsXml.nodes('ArrayOfItems/Item') f(x)\r\n\r\n                        select dc.ItemCache_Item_ID, isnull(c.{2}, dc.{2}) as {2}\r\n                        from @Items i\r\n                        join tbw2ItemCache dc on\r\n                            dc.ItemCache_Item_ID = i.ID and\r\n                            dc.ItemCache_LanguageCode = '00'\r\n                        left join tbw2ItemCache c on\r\n                            c.ItemCache_Item_ID = dc.ItemCache_Item_ID and\r\n                            c.ItemCache_LanguageCode = @LanguageCode", "<ArrayOfItems><Item ID=\" " + string.Join("\"/><Item ID=\"", ids) + "\"/></ArrayOfItems>", languageNumber.ToString("00"), itemCacheFormats[cacheFormat]);
	}

	private string GetItemTextFromDatabase(long id, string format, int languageNumber)
	{
		format = format.Replace("[{currentlanguage}]", languageNumber.ToString("00"), StringComparison.InvariantCultureIgnoreCase);
		MatchCollection matchCollection = formatPlaceholderPattern.Matches(format);
		List<string> fieldNames = new List<string>();
		foreach (Match item in matchCollection)
		{
			// Group 0 is the whole match, so the last group is the captured name.
			if (item.Groups.Count != 0)
			{
				fieldNames.Add(item.Groups[item.Groups.Count - 1].Value);
			}
		}
		// A name needs an underscore after at least one character, because the text up to and
		// including the first underscore is the table prefix (Contact_Name gives Contact_). Names
		// starting with stream_ are skipped.
		fieldNames = fieldNames.Where((string fieldName) => !string.IsNullOrEmpty(fieldName)).Where((string fieldName) => fieldName.IndexOf('_') > 0).Where((string fieldName) => !fieldName.StartsWith("stream_", StringComparison.InvariantCultureIgnoreCase))
			.Distinct()
			.ToList();
		if (!fieldNames.Any())
		{
			return format;
		}
		try
		{
			List<(string Prefix, string Table)> prefixesAndTables = (from tablePrefix in fieldNames.Select((string fieldName) => fieldName.Substring(0, fieldName.IndexOf('_') + 1)).Distinct()
				select GetPrefixAndTable(tablePrefix)).ToList();
			// The first prefix's table is the base table. Each other table is joined on its prefix
			// plus ID, and the row is filtered on the base prefix plus ID equal to the item id.
			var (basePrefix, baseTable) = prefixesAndTables.First();
			string sql = "SELECT " + string.Join(", ", fieldNames) + "\r\nFROM " + baseTable;
			foreach (var (prefix, joinTable) in prefixesAndTables.Skip(1))
			{
				sql = sql + "\r\nJOIN " + joinTable + " ON " + baseTable + "." + basePrefix + "ID = " + joinTable + "." + prefix + "ID";
			}
			sql += $"\r\nWHERE {basePrefix}ID = {id}";
			Table result = portal.GetTable(sql);
			// Placeholders are filled only when exactly one row comes back. Otherwise the format
			// returns with placeholders still in it, and IsGetItemTextSuccessful then rejects it.
			if (result.RowCount == 1)
			{
				for (int i = 0; i < result.Columns.Count; i++)
				{
					// Column names are lowercased and the replace ignores case, so
					// [{Contact_Name}] matches a column returned as CONTACT_NAME.
					format = format.Replace("[{" + result.Columns.get_Column(i).Name.ToLower(System.Globalization.CultureInfo.InvariantCulture) + "}]", result.GetValueAsString(0, i), StringComparison.InvariantCultureIgnoreCase);
				}
			}
		}
		catch (Exception exception)
		{
			trace.Error1(exception, $"Text cannot be retrieved for {id} {format}");
		}
		return format;
	}

	private (string Prefix, string Table) GetPrefixAndTable(string tablePrefix)
	{
		return (tablePrefix, portal.ConfigurationInfo.GetTableFromPrefix(tablePrefix));
	}
}
