/*
 * Models passed to Razor templates. ItemModel exposes one table row's values through a string
 * indexer. PreviewModel adds the portal provider and named collections of child rows, each wrapped
 * as an ItemModel when enumerated. The extensions give templates named wrappers over IsEmpty.
 */
using System.Collections.Generic;
using System.Linq;
using Nortavex.BW2Client.Extensions;
using Nortavex.HtmlRazorEngine;
using Nortavex.Utils;

namespace Nortavex.Previews.Previewer.Html.Razor
{
	public class ItemModel : RazorModelBase
	{
		readonly ITableRow tableRow;

		public ItemModel(ITableRow tableRow)
		{
			this.tableRow = tableRow;
		}

		public object this[string propertyName]
		{
			get
			{
				return tableRow[propertyName];
			}
		}
	}

	public class PreviewModel : ItemModel
	{
		readonly IDictionary<string, IEnumerable<ITableRow>> items;

		public IPortalProvider PortalProvider { get; private set; }

		public PreviewModel(IPortalProvider portalProvider, ITableRow tableRow, IDictionary<string, IEnumerable<ITableRow>> items = null) : base(tableRow)
		{
			this.items = items;
			this.PortalProvider = portalProvider;
		}

		/// <summary>
		/// The Select is lazy, so new ItemModel wrappers are built on each enumeration; an unknown
		/// name, or items left null, throws.
		/// </summary>
		public IEnumerable<ItemModel> GetItems(string name)
		{
			return items[name].Select(i => new ItemModel(i));
		}
	}

	public static class PreviewModelExtensions
	{
		public static bool IsEmptyStr(this string source)
		{
			return source.IsEmpty();
		}

		public static bool IsEmptyEnumerable<T>(this IEnumerable<T> source)
		{
			return source.IsEmpty();
		}
	}
}
