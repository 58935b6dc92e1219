/*
 * Builds an aggregate query from a base SQL statement and runs it to fill a DataTable for the
 * pivot. GetDataTable escapes the setting names and swaps the statement's column list for a
 * placeholder. It appends GROUP BY on every dimension, then fills the placeholder with the
 * dimension columns and the aggregated measures. Conditions from whereValues and filterSql go into
 * the WHERE part before the caller's delegate runs the SQL. The result gets translation columns
 * for dimensions that ask for them and is converted using each dimension's special formatter.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
// (017 has no OblaTec.BW2Browser.Singletons namespace; nothing of it is used here)
// using OblaTec.BW2Browser.Singletons;
using OblaTec.BW2Browser.Tools;
using Nortavex.Controls.Pivot.Extensions;
using Nortavex.Controls.Pivot.PivotGrid;
using Nortavex.Controls.Pivot.PivotGrid.Helpers;

namespace Nortavex.Controls.Pivot.Helpers
{
    public static class LoadDataHelper
    {
        /// <summary>
        /// Returns null when no dimension or no measure remains. When whereValues is set, hidden
        /// settings are kept too, so the query groups by every configured dimension.
        /// </summary>
        public static DataTable GetDataTable(List<DimensionSetting> dimensionsIn, List<MeasureSetting> measuresIn, string sqlStatement, string filterSql, BusinessItem businessItem, Func<string, Table> getTableFromSqlFunc, Dictionary<string, object> whereValues = null)
        {
            var dimensions = ToSafeSqlNames(dimensionsIn).Where(x => x.Visible || whereValues != null).ToList();
            var measures = ToSafeSqlNames(measuresIn).Where(x => x.Visible || whereValues != null).ToList();

            if (measures.Count == 0 || dimensions.Count == 0)
            {
                return null;
            }

            var filteredSql = sqlStatement;
            var index = 0;
            var lenght = 0;
            var column = TableUtilities.GetColumnPart(sqlStatement, ref lenght, ref index);

            //Insert a marker before and after the columns
            filteredSql = filteredSql.Insert(filteredSql.IndexOf(column, StringComparison.Ordinal), "[{");
            filteredSql = filteredSql.Insert(filteredSql.IndexOf(column, StringComparison.Ordinal) + column.Length, "}]");

            //Remove columns
            filteredSql = filteredSql.Replace("[{" + column + "}]", Environment.NewLine + "<!SELECT>" + Environment.NewLine);

            var whereInjection = string.Empty;
            if (whereValues != null)
            {
                // A key with a null value is compared with IS NULL so only the null group is
                // returned. Keys go into the SQL unescaped.
                var clauses = whereValues.Select(whereValue => whereValue.Value == null || whereValue.Value == DBNull.Value ? whereValue.Key + " IS NULL" : whereValue.Key + " = " + ToSqlLiteral(whereValue.Value)).ToList();
                // An empty dictionary gives empty text, so no condition is added, but hidden
                // settings stay included.
                whereInjection = string.Join(" AND ", clauses);
            }

            var separator = "," + Environment.NewLine;
            // Names already have their quotes doubled, so Cust'Name gives Cust''Name AS
            // 'Cust''Name'.
            var dimensionSqlFields = dimensions.Join(separator, m => m.Name + " AS '" + m.Name + "'");
            var dimensionSqlGroupBy = dimensions.Join(separator, m => m.Name);
            // The earlier check keeps dimensions non-empty, so GROUP BY is always appended at the
            // very end of the statement.
            if (dimensionSqlGroupBy != string.Empty)
            {
                filteredSql += Environment.NewLine + " GROUP BY " + dimensionSqlGroupBy;
            }

            if (!string.IsNullOrEmpty(dimensionSqlFields))
            {
                dimensionSqlFields += separator;
            }

            // Measures follow the dimensions. Formula SUM on Amount gives SUM(Amount) AS 'Amount'.
            dimensionSqlFields += measures.Join(separator, d => FormulaToString(d) + " AS '" + d.Name + "'");

            filteredSql = filteredSql.Replace("<!SELECT>", dimensionSqlFields);

            // The whereValues conditions come first and are joined to filterSql with AND inside
            // the statement's WHERE part.
            if (filterSql != string.Empty)
            {
                filteredSql = TableUtilities.InsertIntoWherePart(filteredSql, (whereInjection != string.Empty ? whereInjection + " AND " : string.Empty) + filterSql);
            }
            else if (whereInjection != string.Empty)
            {
                filteredSql = TableUtilities.InsertIntoWherePart(filteredSql, whereInjection);
            }

            var table = getTableFromSqlFunc(filteredSql);

            AddTranslatedFields(dimensions, table, businessItem.Portal);

            // ToDictionary throws if two dimensions have the same name.
            return BwTableToDataTableConverter.Convert(table, dimensions.ToDictionary(x => x.Name, x => x.SpecialFormatter), businessItem);
        }

        /// <summary>
        /// For each dimension with a translation format, a companion column named Translate_ plus
        /// the name is added if it is missing. If it exists but is not related, it is refreshed; if
        /// it is related, it is retranslated and its dependants are updated. The format is passed
        /// as the enum name, such as "Short".
        /// </summary>
        private static void AddTranslatedFields(List<DimensionSetting> fields, Table table, Portal portal)
        {
            foreach (var setting in fields)
            {
                if (setting.TranslationFormat != TranslationFormat.None)
                {
                    var fieldName = setting.Name;
                    var translationColumnName = "Translate_" + setting.Name; // field name with "Translate_" in the beginning
                    var translatedFieldName = fieldName;
                    var format = setting.TranslationFormat.ToString();

                    if (table.Columns[translationColumnName])
                    {
                        if (!table.Columns.get_Column(translationColumnName).IsRelated)
                        {
                            table.Columns.RefreshRelated(translationColumnName, fieldName, table.Columns.get_Column(translationColumnName).Index, format, translatedFieldName, portal);
                        }
                        else
                        {
                            table.Columns.get_Column(translationColumnName).Translate(format, translatedFieldName, "");
                            table.Columns.UpdateChildren(table.Columns.get_Column(translationColumnName).Index, fieldName, table.Columns.Count - 1);   //remove 1 to update all columns after index for the dll
                        }
                    }
                    else
                    {
                        table.Columns.AddRelated(translationColumnName, fieldName, format, translatedFieldName, portal);
                    }
                }
            }
        }

        /// <summary>
        /// Doubles single quotes, so It's becomes It''s. A null input throws.
        /// </summary>
        private static string SafeSqlLiteral(string inputSql)
        {
            return inputSql.Replace("'", "''");
        }

        /// <summary>
        /// Bools become 1 or 0, and numbers are written unquoted in invariant culture, so 2.5 stays
        /// 2.5 under any locale. DateTimes become quoted ISO-style text with milliseconds, and any
        /// other value becomes quoted, escaped text.
        /// </summary>
        private static string ToSqlLiteral(object value)
        {
            switch (value)
            {
                case bool b:
                    return b ? "1" : "0";
                case byte _:
                case sbyte _:
                case short _:
                case ushort _:
                case int _:
                case uint _:
                case long _:
                case ulong _:
                case float _:
                case double _:
                case decimal _:
                    return Convert.ToString(value, CultureInfo.InvariantCulture);
                case DateTime d:
                    return "'" + d.ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture) + "'";
                default:
                    return "'" + SafeSqlLiteral(Convert.ToString(value, CultureInfo.InvariantCulture)) + "'";
            }
        }

        /// <summary>
        /// Select is lazy, so new settings are built on each enumeration. GetDataTable fixes them
        /// with ToList.
        /// </summary>
        private static IEnumerable<DimensionSetting> ToSafeSqlNames(IEnumerable<DimensionSetting> dimensions)
        {
            return dimensions.Select(x => new DimensionSetting
            {
                Name = SafeSqlLiteral(x.Name),
                TranslationFormat = x.TranslationFormat,
                SpecialFormatter = x.SpecialFormatter,
                Visible = x.Visible
            });
        }

        private static IEnumerable<MeasureSetting> ToSafeSqlNames(IEnumerable<MeasureSetting> measures)
        {
            return measures.Select(x => new MeasureSetting
            {
                Name = SafeSqlLiteral(x.Name),
                Formula = x.Formula,
                Visible = x.Visible
            });
        }

        /// <summary>
        /// COUNT_DISTINCT gives COUNT(DISTINCT Name), and AGGREGATION_IN_QUERY uses the name itself
        /// as the expression. Any other formula uses its enum name as the function, so MAX on
        /// Amount gives MAX(Amount).
        /// </summary>
        private static string FormulaToString(MeasureSetting setting)
        {
            if (setting.Formula == Formula.COUNT_DISTINCT)
            {
                return "COUNT(DISTINCT " + setting.Name + ")";
            }
            else if (setting.Formula == Formula.AGGREGATION_IN_QUERY)
            {
                // The field already holds an aggregate expression, so it is used as written,
                // without the doubled quotes that the alias needs.
                return setting.Name.Replace("''", "'");
            }
            else
            {
                return setting.Formula + "(" + setting.Name + ")";
            }
        }
    }
}
