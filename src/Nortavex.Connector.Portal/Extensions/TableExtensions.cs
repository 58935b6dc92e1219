/*
 * Lazily turns each row of a Table into an item by giving the caller an accessor that maps a
 * column name to that row's value.
 */
using System;
using System.Collections.Generic;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Connector.Portal.Extensions
{
    public static class TableExtensions
    {
        public static IEnumerable<T> ToEnumerable<T>(this Table source, Func<Func<string,object>, T> getItemFunc)
        {
            // A null or empty table yields an empty sequence instead of throwing.
            if (source == null || source.RowCount == 0) yield break;

            for (var i = 0; i < source.RowCount; i++)
            {
                // The accessor reads the row at the loop's current index, so getItemFunc has to
                // use it before returning rather than keep it for later.
                Func<string, object> row = columnName => source.GetValue(i, columnName);
                yield return getItemFunc(row);
            }
        }
    }
}
