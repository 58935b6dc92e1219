/*
 * Describes a named data-source query stored as XML in tbw2DataSources and runs it to produce a
 * table. Load fetches the rows for the requested names in one SELECT and requires exactly one row
 * per name. Parse then builds each instance, optionally of a subclass named in the Class element,
 * with its SQL clauses, filter keys and column metadata. LoadTable asks an IFilters implementation
 * for the SQL of the selected filters, and GetSqlStatement assembles the full statement.
 * LoadDataTable converts the result into a DataTable, sets translated captions and swaps
 * configured ID columns for cached item text. The FilterKeys setter splits keys into two groups,
 * and both LoadTable and GetSqlStatement rely on those groups.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;

namespace Nortavex.Controls.Dashboard.DataSource
{
	public class QueryDefinition
	{
		/// <summary>
		/// LoadTable calls GetSelectedFiltersSQL once with the semicolon-joined plain keys. It then
		/// calls it once for each colon-containing statement key.
		/// </summary>
		public interface IFilters
		{
			string GetSelectedFiltersSQL(string filterKey);

			IEnumerable<SimpleSQLFilter> GetSelectedFilters();
		}

		/// <summary>
		/// Metadata from one Column element. CaptionKey is looked up in the translation for the
		/// DataTable caption, and TranslateFormat drives the ID-to-text swap in LoadDataTable.
		/// Translation is only stored and returned by GetColumnTranslation.
		/// </summary>
		public class Column
		{
			public string Name { get; private set; }

			public string CaptionKey { get; private set; }

			public string TranslateFormat { get; private set; }

			public string Translation { get; private set; }

			public Column(string name, string captionKey, string translateFormat, string translation)
			{
				Name = name;
				CaptionKey = captionKey;
				TranslateFormat = translateFormat;
				Translation = translation;
			}
		}

		private string _filterKeys;

		/// <summary>
		/// Plain keys, each followed by ';', for example "Year;Customer;". Null when FilterKeys is
		/// null or empty.
		/// </summary>
		private string _whereFilterKeys;

		/// <summary>
		/// Keys containing ':' after the first character. Each names a "[{key}]" placeholder inside
		/// the SQL text.
		/// </summary>
		private HashSet<string> _statementFilterKeys;

		/// <summary>
		/// Keyed by the Column element's Name attribute and filled by Parse.
		/// </summary>
		private Dictionary<string, Column> _columns;

		public string Name { get; private set; }

		public string SqlSelect { get; private set; }

		public string SqlWhere { get; private set; }

		public string SqlGroupBy { get; private set; }

		public string SqlHaving { get; private set; }

		public string SqlOrderBy { get; private set; }

		public string SqlQueryHint { get; private set; }

		public string FilterKeys
		{
			get
			{
				return _filterKeys;
			}
			// Example: "Year;Region:Top;;Customer" splits, dropping the empty entry. "Region:Top"
			// has ':' at index 6, so it becomes a statement key, and _whereFilterKeys becomes
			// "Year;Customer;". A key starting with ':' (index 0) counts as a plain key. Null or
			// empty clears both derived fields.
			private set
			{
				_filterKeys = value;
				if (!string.IsNullOrEmpty(value))
				{
					_statementFilterKeys = new HashSet<string>();
					StringBuilder stringBuilder = new StringBuilder();
					string[] keys = value.Split(new char[1] { ';' }, StringSplitOptions.RemoveEmptyEntries);
					foreach (string key in keys)
					{
						if (key.IndexOf(':') > 0)
						{
							_statementFilterKeys.Add(key);
						}
						else
						{
							stringBuilder.Append(key).Append(';');
						}
					}
					_whereFilterKeys = stringBuilder.ToString();
				}
				else
				{
					_statementFilterKeys = null;
					_whereFilterKeys = null;
				}
			}
		}

		public string CubeNames { get; private set; }

		public string TableNames { get; private set; }

		/// <summary>
		/// The built statement passes through the application start item's ReplaceSQL before it
		/// runs. When there are no filter keys, filters is never called.
		/// </summary>
		public virtual Table LoadTable(Portal p, IFilters filters)
		{
			string selectedFiltersSQL = null;
			Dictionary<string, string> dictionary = null;
			if (!string.IsNullOrEmpty(_whereFilterKeys))
			{
				selectedFiltersSQL = filters.GetSelectedFiltersSQL(_whereFilterKeys);
			}
			if (_statementFilterKeys != null)
			{
				dictionary = new Dictionary<string, string>();
				foreach (string statementFilterKey in _statementFilterKeys)
				{
					// The HashSet holds no duplicate keys, so Add cannot throw here.
					dictionary.Add(statementFilterKey, filters.GetSelectedFiltersSQL(statementFilterKey));
				}
			}
			string sqlStatement = GetSqlStatement(selectedFiltersSQL, dictionary);
			return p.GetTable(p.Application.StartItem.ReplaceSQL(sqlStatement));
		}

		public virtual DataTable LoadDataTable(Portal p, IFilters filters)
		{
			Table table = LoadTable(p, filters);
			DataTable dataTable = table.GetDataTable();
			dataTable.TableName = Name;
			for (int i = 0; i < table.Columns.Count; i++)
			{
				// GetColumnCaptionKey throws when a result column is not declared, so every column
				// the SQL returns must appear in Columns.
				string columnCaptionKey = GetColumnCaptionKey(table.Columns.get_Column(i).Name);
				if (!string.IsNullOrEmpty(columnCaptionKey) && p.Translation.ContainsTranslation(columnCaptionKey))
				{
					dataTable.Columns[i].Caption = p.Translation.GetFieldCurrentCaption(columnCaptionKey);
				}
				else
				{
					// With no caption key, or a key the translation does not contain, the raw
					// column name becomes the caption.
					dataTable.Columns[i].Caption = table.Columns.get_Column(i).Name;
				}
			}
			foreach (Column value in _columns.Values)
			{
				// Only columns with a TranslateFormat whose result type is int or long are
				// swapped. Other types keep their raw values.
				if (string.IsNullOrEmpty(value.TranslateFormat) || (dataTable.Columns[value.Name].DataType != typeof(int) && dataTable.Columns[value.Name].DataType != typeof(long)))
				{
					continue;
				}
				DataColumn dataColumn = dataTable.Columns.Add(value.Name + "_Translated", typeof(string));
				dataColumn.Caption = dataTable.Columns[value.Name].Caption;
				foreach (DataRow row in dataTable.Rows)
				{
					object cellValue = row[value.Name];
					// Null cells, DBNull cells, and IDs whose cached text is empty stay DBNull in
					// the new column.
					if (cellValue != null && cellValue != DBNull.Value)
					{
						long id = Convert.ToInt64(cellValue);
						string itemText = Portal.CurrentInstance.Cache.GetItemText(id, value.TranslateFormat);
						if (!string.IsNullOrEmpty(itemText))
						{
							row[dataColumn] = itemText;
						}
					}
				}
				// The raw column is removed and the text column takes its name, so lookups by name
				// still work. The column now sits at the end of the table.
				dataTable.Columns.Remove(dataTable.Columns[value.Name]);
				dataColumn.ColumnName = value.Name;
			}
			return dataTable;
		}

		public string GetColumnCaptionKey(string name)
		{
			AssertColumnExists(name);
			return _columns[name].CaptionKey;
		}

		public string GetColumnCacheFormat(string name)
		{
			AssertColumnExists(name);
			return _columns[name].TranslateFormat;
		}

		public string GetColumnTranslation(string name)
		{
			AssertColumnExists(name);
			return _columns[name].Translation;
		}

		private void AssertColumnExists(string name)
		{
			if (!_columns.ContainsKey(name))
			{
				throw new ArgumentOutOfRangeException($"Column {name} does not exist in the query definition {Name}");
			}
		}

		/// <summary>
		/// Builds the statement in this order: select, WHERE, filters, GROUP BY, HAVING, ORDER BY,
		/// then the hint. Example: select "SELECT a FROM t", where "x=1" and filter "y=2" give
		/// "SELECT a FROM t WHERE (x=1) AND y=2". Without SqlWhere the result is "SELECT a FROM t
		/// WHERE y=2". Placeholders are replaced across the whole text, including the select part.
		/// </summary>
		protected string GetSqlStatement(string whereFilterSql, IDictionary<string, string> statementFilters)
		{
			StringBuilder stringBuilder = new StringBuilder(SqlSelect);
			if (!string.IsNullOrWhiteSpace(SqlWhere))
			{
				stringBuilder.Append(" WHERE (").Append(SqlWhere).Append(")");
			}
			if (!string.IsNullOrWhiteSpace(whereFilterSql))
			{
				string value = (string.IsNullOrWhiteSpace(SqlWhere) ? " WHERE " : " AND ");
				stringBuilder.Append(value).Append(whereFilterSql);
			}
			if (!string.IsNullOrWhiteSpace(SqlGroupBy))
			{
				stringBuilder.Append(" GROUP BY ").Append(SqlGroupBy);
			}
			if (!string.IsNullOrWhiteSpace(SqlHaving))
			{
				stringBuilder.Append(" HAVING ").Append(SqlHaving);
			}
			if (!string.IsNullOrWhiteSpace(SqlOrderBy))
			{
				stringBuilder.Append(" ORDER BY ").Append(SqlOrderBy);
			}
			if (!string.IsNullOrWhiteSpace(SqlQueryHint))
			{
				// The hint is appended with no separating space, so its text must start with one.
				stringBuilder.Append(SqlQueryHint);
			}
			if (statementFilters != null)
			{
				foreach (KeyValuePair<string, string> statementFilter in statementFilters)
				{
					if (!string.IsNullOrEmpty(statementFilter.Value))
					{
						stringBuilder.Replace("[{" + statementFilter.Key + "}]", statementFilter.Value);
					}
				}
			}
			// This pass only finds placeholders whose filter SQL was null or empty, because the
			// others were already replaced. "(1=1)" leaves such a condition always true.
			if (_statementFilterKeys != null)
			{
				foreach (string statementFilterKey in _statementFilterKeys)
				{
					stringBuilder.Replace("[{" + statementFilterKey + "}]", "(1=1)");
				}
			}
			return stringBuilder.ToString();
		}

		/// <summary>
		/// Requires a DataSource root, a non-blank SQLStatement and a Columns element. Other clause
		/// elements are optional, and their properties stay null when absent.
		/// </summary>
		private static QueryDefinition Parse(XElement e)
		{
			if (string.CompareOrdinal(e.Name.LocalName, "DataSource") != 0)
			{
				throw new ArgumentException($"Query definition xml should have DataSource as its root element. Actual value: {e.Name.LocalName}");
			}
			QueryDefinition queryDefinition;
			XElement xElement = e.Element("Class");
			if (xElement != null && !string.IsNullOrWhiteSpace(xElement.Value))
			{
				// Without an assembly-qualified name, Type.GetType only resolves types in the
				// calling assembly or mscorlib.
				Type type = Type.GetType(xElement.Value, throwOnError: false, ignoreCase: false);
				if (type == null)
				{
					throw new ArgumentException($"Failed to load query definition type: {xElement.Value}");
				}
				// Activator needs a public parameterless constructor. `as` yields null for a type
				// that does not derive from QueryDefinition, which leads to the cast error.
				queryDefinition = Activator.CreateInstance(type) as QueryDefinition;
				if (queryDefinition == null)
				{
					throw new ArgumentException($"Failed to cast query definition type: {xElement.Value}");
				}
			}
			else
			{
				queryDefinition = new QueryDefinition();
			}
			XElement xElement2 = e.Element("SQLStatement");
			if (xElement2 == null || string.IsNullOrWhiteSpace(xElement2.Value))
			{
				throw new ArgumentException("Query definition should contain a non empty SQLStatement");
			}
			queryDefinition.SqlSelect = xElement2.Value;
			XElement xElement3 = e.Element("SQLWhere");
			if (xElement3 != null)
			{
				queryDefinition.SqlWhere = xElement3.Value;
			}
			XElement xElement4 = e.Element("SQLGroupBy");
			if (xElement4 != null)
			{
				queryDefinition.SqlGroupBy = xElement4.Value;
			}
			XElement xElement5 = e.Element("SQLHaving");
			if (xElement5 != null)
			{
				queryDefinition.SqlHaving = xElement5.Value;
			}
			XElement xElement6 = e.Element("SQLOrderBy");
			if (xElement6 != null)
			{
				queryDefinition.SqlOrderBy = xElement6.Value;
			}
			XElement xElement7 = e.Element("SQLQueryHint");
			if (xElement7 != null)
			{
				queryDefinition.SqlQueryHint = xElement7.Value;
			}
			XElement xElement8 = e.Element("FilterKeys");
			if (xElement8 != null)
			{
				queryDefinition.FilterKeys = xElement8.Value;
			}
			XElement xElement9 = e.Element("Cubes");
			if (xElement9 != null)
			{
				queryDefinition.CubeNames = xElement9.Value;
			}
			XElement xElement10 = e.Element("Tables");
			if (xElement10 != null)
			{
				queryDefinition.TableNames = xElement10.Value;
			}
			// Only a missing Columns element throws here.
			IEnumerable<XElement> enumerable = ((e.Element("Columns") != null) ? e.Element("Columns").Elements("Column") : null);
			if (enumerable == null)
			{
				throw new ArgumentException("Query definition should contain at least one column");
			}
			queryDefinition._columns = new Dictionary<string, Column>();
			foreach (XElement item in enumerable)
			{
				XAttribute xAttribute = item.Attribute("Name");
				if (xAttribute == null || string.IsNullOrWhiteSpace(xAttribute.Value))
				{
					throw new ArgumentException("Query definition columns should have non-empty names");
				}
				XElement xElement11 = item.Element("CaptionKey");
				XElement xElement12 = item.Element("TranslateFormat");
				XElement xElement13 = item.Element("Translation");
				// Dictionary.Add throws ArgumentException on a duplicate column name. Absent child
				// elements give null metadata.
				queryDefinition._columns.Add(xAttribute.Value, new Column(xAttribute.Value, (xElement11 != null) ? xElement11.Value : null, (xElement12 != null) ? xElement12.Value : null, (xElement13 != null) ? xElement13.Value : null));
			}
			return queryDefinition;
		}

		/// <summary>
		/// With one name, the list overload either throws or returns exactly one definition.
		/// </summary>
		public static QueryDefinition Load(Portal p, string name)
		{
			return Load(p, new string[1] { name }).FirstOrDefault();
		}

		/// <summary>
		/// Example: names "A" and "B" build "... WHERE (DataSource_Name LIKE &lt;A&gt;) OR
		/// (DataSource_Name LIKE &lt;B&gt;)", with each name passed through CDBStr. Exactly 2 rows
		/// must come back. The list follows the returned row order, not the order of names.
		/// </summary>
		public static List<QueryDefinition> Load(Portal p, IEnumerable<string> names)
		{
			if (names == null)
			{
				throw new ArgumentNullException();
			}
			StringBuilder stringBuilder = new StringBuilder("SELECT DataSource_Name, DataSource_DefinitionXML FROM tbw2DataSources WHERE");
			int nameCount = 0;
			foreach (string name in names)
			{
				if (string.IsNullOrWhiteSpace(name))
				{
					throw new ArgumentOutOfRangeException("Datasource name cannot be empty");
				}
				// The post-increment puts " OR" before every name except the first, and it also
				// counts the names.
				if (nameCount++ > 0)
				{
					stringBuilder.Append(" OR");
				}
				stringBuilder.Append(" (DataSource_Name LIKE ").Append(BW2GlobalModule.CDBStr(name)).Append(")");
			}
			if (nameCount == 0)
			{
				throw new ArgumentOutOfRangeException("Datasource list requires at least one name");
			}
			Table table = p.GetTable(stringBuilder.ToString());
			if (table.RowCount != nameCount)
			{
				throw new InvalidOperationException($"Failed to load at least one Datasource by name. Excepted {nameCount}, actually loaded {table.RowCount}");
			}
			List<QueryDefinition> list = new List<QueryDefinition>();
			for (int i = 0; i < table.RowCount; i++)
			{
				string dataSourceName = Convert.ToString(table.GetValue(i, 0));
				string definitionXml = Convert.ToString(table.GetValue(i, 1));
				if (string.IsNullOrWhiteSpace(definitionXml))
				{
					throw new ArgumentNullException($"Datasource [{dataSourceName}] has an empty definition xml");
				}
				using (StringReader reader = new StringReader(definitionXml))
				{
					QueryDefinition queryDefinition = Parse(XDocument.Load(reader).Root);
					// Name comes from the table's DataSource_Name column, not from the XML.
					queryDefinition.Name = dataSourceName;
					list.Add(queryDefinition);
				}
			}
			return list;
		}

		/// <summary>
		/// Returns every data-source name with no filter, in the order the rows come back.
		/// </summary>
		public static List<string> LoadNames(Portal p)
		{
			List<string> list = new List<string>();
			Table table = p.GetTable("SELECT DataSource_Name FROM tbw2DataSources");
			for (int i = 0; i < table.RowCount; i++)
			{
				list.Add(Convert.ToString(table.GetValue(i, 0)));
			}
			return list;
		}
	}
}
