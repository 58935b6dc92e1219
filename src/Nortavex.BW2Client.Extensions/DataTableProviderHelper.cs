/*
 * Presents the rows of a Table as ITableRow objects created lazily, which read cells on demand
 * through a callback that turns null and DBNull into null. They convert the values with
 * System.Convert.
 */
using System;
using System.Collections.Generic;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;

namespace Nortavex.BW2Client.Extensions
{
	internal class TableRow : ITableRow
	{
		private readonly Func<int, string, object> getValueFunc;
		private readonly int rowIndex;

		public TableRow(int rowIndex, Func<int, string, object> getValueFunc)
		{
			this.rowIndex = rowIndex;
			this.getValueFunc = getValueFunc;
		}

		public object this[string columnName]
		{
			get
			{
				return getValueFunc.Invoke(rowIndex, columnName);
			}
		}

		public long AsInt64(string columnName)
		{
			return Convert.ToInt64(this[columnName]);
		}

		public int AsInt32(string columnName)
		{
			return Convert.ToInt32(this[columnName]);
		}

		public bool AsBoolean(string columnName)
		{
			return Convert.ToBoolean(this[columnName]);
		}

		public string AsString(string columnName)
		{
			return Convert.ToString(this[columnName]);
		}

		public DateTime AsDateTime(string columnName)
		{
			return Convert.ToDateTime(this[columnName]);
		}

		public DateTime? AsNullableDateTime(string columnName)
		{
            var value = AsDateTime(columnName);

            // A null cell becomes DateTime.MinValue through Convert.ToDateTime and then maps to
            // null here, as does a value actually stored as MinValue.
            return value == DateTime.MinValue ? (DateTime?)null : value;
		}

		public decimal AsDecimal(string columnName)
		{
			return Convert.ToDecimal(this[columnName]);
		}

		public byte[] AsBinary(string columnName)
		{
			// A cell that is not a byte array throws InvalidCastException; a null cell returns
			// null.
			return (byte[])this[columnName];
		}
	}

	public static class DataTableProviderHelper
	{
		public static IEnumerable<ITableRow> GetTableRows(this Table source)
		{
			// RowCount is checked on every step, and cells are read only when a row is indexed,
			// not while enumerating.
			for (int i = 0; i < source.RowCount; i++)
			{
				Func<int, string, object> f = (rowIndex, columnName) =>
				{
					var v = source.GetValue(rowIndex, columnName);
					return (v == null || v == DBNull.Value) ? null : v;
				};

				yield return new TableRow(i, f);
			}
		}
    }
}
