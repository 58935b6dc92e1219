/*
 * Turns a Table into an ADO.NET DataTable and maps between CLR types and DataTypeEnum in both
 * directions. Convert first builds the schema with ProcessColumns and then fills it with
 * ProcessRows; both walk the source columns in the same order and match target columns by name.
 * When a column has a special formatter other than None, a string column is added directly before
 * its raw column and holds the formatted text. ID columns whose value is zero are stored as
 * DBNull.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Column = OblaTec.BW2Browser.Tools.Column;

namespace Nortavex.Controls.Pivot.PivotGrid.Helpers
{
    public static class BwTableToDataTableConverter
    {
        /// <summary>
        /// ProcessRows writes cells by column name, so it depends on ProcessColumns having created
        /// every target column first. specialFormatterSettings is read through TryGetValue for
        /// every column, so it must not be null; an empty dictionary means no formatted columns are
        /// added.
        /// </summary>
        public static DataTable Convert(Table table, Dictionary<string, SpecialFormatter> specialFormatterSettings, BusinessItem businessItem)
        {
            var dataTable = new DataTable();

            ProcessColumns(table, specialFormatterSettings, dataTable);
            ProcessRows(table, specialFormatterSettings, businessItem, dataTable);

            return dataTable;
        }

        /// <summary>
        /// Uses exact type equality over the same eleven types that GetTypeFromDataTypeEnum
        /// returns. Any other type, including nullable forms such as int?, throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public static DataTypeEnum GetDataTypeEnumFromType(Type type)
        {
            if (type == typeof(Int64))
            {
                return DataTypeEnum.tLong;
            }

            if (type == typeof(Int32))
            {
                return DataTypeEnum.tInteger;
            }

            if (type == typeof(Int16))
            {
                return DataTypeEnum.tShort;
            }

            if (type == typeof(Byte))
            {
                return DataTypeEnum.tByte;
            }

            if (type == typeof(Boolean))
            {
                return DataTypeEnum.tBoolean;
            }

            if (type == typeof(Double))
            {
                return DataTypeEnum.tDouble;
            }

            if (type == typeof(Decimal))
            {
                return DataTypeEnum.tDecimal;
            }

            if (type == typeof(DateTime))
            {
                return DataTypeEnum.tDate;
            }

            if (type == typeof(String))
            {
                return DataTypeEnum.tString;
            }

            if (type == typeof(byte[]))
            {
                return DataTypeEnum.tByteArray;
            }

            if (type == typeof(Guid))
            {
                return DataTypeEnum.tUniqueID;
            }

            throw new ArgumentOutOfRangeException("type");
        }

        /// <summary>
        /// Inverse of GetDataTypeEnumFromType. Any enum value outside the eleven listed cases
        /// throws, and ProcessColumns lets that exception propagate out of Convert.
        /// </summary>
        public static Type GetTypeFromDataTypeEnum(DataTypeEnum dataTypeEnum)
        {
            switch (dataTypeEnum)
            {
                case DataTypeEnum.tLong:
                    return typeof(Int64);
                case DataTypeEnum.tInteger:
                    return typeof(Int32);
                case DataTypeEnum.tShort:
                    return typeof(Int16);
                case DataTypeEnum.tByte:
                    return typeof(Byte);
                case DataTypeEnum.tBoolean:
                    return typeof(Boolean);
                case DataTypeEnum.tDouble:
                    return typeof(Double);
                case DataTypeEnum.tDecimal:
                    return typeof(Decimal);
                case DataTypeEnum.tDate:
                    return typeof(DateTime);
                case DataTypeEnum.tString:
                    return typeof(String);
                case DataTypeEnum.tByteArray:
                    return typeof(byte[]);
                case DataTypeEnum.tUniqueID:
                    return typeof(Guid);
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// Returns a display string, or an empty string when the value cannot be interpreted. Month
        /// is resolved to a month name here. Every other formatter parses the value as a double and
        /// formats it with a pattern that may include a caption taken from businessItem.
        /// </summary>
        private static object ApplySpecialFormatter(object val, SpecialFormatter specialFormatter, BusinessItem businessItem)
        {
            // Convert.ToString turns null and DBNull into an empty string, so the parse steps
            // below fail for them and the result is an empty string.
            var s = System.Convert.ToString(val);
            if (specialFormatter == SpecialFormatter.Month)
            {
                int month;
                if (!int.TryParse(s, out month))
                {
                    return string.Empty;
                }

                if (month < 1 || month > 12)
                {
                    return string.Empty;
                }

                // Only the month part of this date is read. "MMMM" gives the full month name in
                // the current culture, e.g. 3 becomes "March" under an English culture.
                return new DateTime(2000, month, 1).ToString("MMMM");
            }

            // Stays empty for any formatter without a branch below, and d.ToString("") then uses
            // general numeric formatting.
            var format = string.Empty;
            if (specialFormatter == SpecialFormatter.Quarter)
            {
                if (CultureInfo.CurrentUICulture.TwoLetterISOLanguageName == "de")
                {
                    // The backslash makes the dot a literal character rather than a decimal point,
                    // so a value of 3 renders as "3. " followed by the caption.
                    format = @"#0\. " + businessItem.GetCaptionByKey(@"Quarter");
                }
                else
                {
                    format = "#0 " + businessItem.GetCaptionByKey(@"Quarter");
                }
            }
            else if (specialFormatter == SpecialFormatter.Weekday)
            {
                // The caption itself is used as the custom numeric format string for the parsed
                // value.
                format = businessItem.GetCaptionByKey(@"Weekday");
            }
            else if (specialFormatter == SpecialFormatter.Week)
            {
                format = businessItem.GetCaptionByKey(@"Week");
            }

            double d;
            // double.TryParse uses the current culture, so the value's decimal separator must
            // match that culture.
            if (double.TryParse(s, out d))
            {
                return d.ToString(format);
            }

            return string.Empty;
        }

        /// <summary>
        /// Adds one DataColumn per source column, typed from its DataTypeEnum. A column with a
        /// non-None formatter is preceded by an extra string column.
        /// </summary>
        private static void ProcessColumns(Table table, Dictionary<string, SpecialFormatter> specialFormatterSettings, DataTable dataTable)
        {
            for (var i = 0; i < table.Columns.Count; i++)
            {
                Column column = table.Columns.get_Column(i);
                var dataType = column.DataType;

                SpecialFormatter specialFormatter;
                if (specialFormatterSettings.TryGetValue(column.Name, out specialFormatter))
                {
                    if (specialFormatter != SpecialFormatter.None)
                    {
                        // This is added before the raw column, so the formatted text sits
                        // immediately to the left of its source value.
                        dataTable.Columns.Add(ColumnNameHelper.GetFormattedColumnName(column), typeof(string));
                    }
                }

                var type = GetTypeFromDataTypeEnum(dataType);

                // Only ID columns accept DBNull, which matches ProcessRows replacing zero IDs with
                // DBNull.
                var tableColumn = new DataColumn(column.Name, type)
                {
                    AllowDBNull = column.IDColumn,
                };

                dataTable.Columns.Add(tableColumn);
            }
        }

        /// <summary>
        /// Fills one DataRow per source row, reading cells by row index j and column index i. It
        /// writes the formatted column first and then the raw column.
        /// </summary>
        private static void ProcessRows(Table table, Dictionary<string, SpecialFormatter> specialFormatterSettings, BusinessItem businessItem, DataTable dataTable)
        {
            for (var j = 0; j < table.RowCount; j++)
            {
                var row = dataTable.NewRow();
                for (var i = 0; i < table.Columns.Count; i++)
                {
                    Column column = table.Columns.get_Column(i);

                    var val = table.GetValue(j, i);

                    if (column.IDColumn)
                    {
                        // The conversion to long is used only for the zero test; non-zero IDs keep
                        // their original value and type. For example, 0 becomes DBNull while 17
                        // stays 17.
                        var idVal = System.Convert.ToInt64(val);
                        if (idVal == 0)
                        {
                            val = DBNull.Value;
                        }
                    }

                    SpecialFormatter specialFormatter;
                    if (specialFormatterSettings.TryGetValue(column.Name, out specialFormatter))
                    {
                        if (specialFormatter != SpecialFormatter.None)
                        {
                            // The formatter receives the value after the ID substitution, so a
                            // zero ID reaches it as DBNull and produces an empty string.
                            row[ColumnNameHelper.GetFormattedColumnName(column)] = ApplySpecialFormatter(val, specialFormatter, businessItem);
                        }
                    }

                    row[column.Name] = val;
                }
                dataTable.Rows.Add(row);
            }
        }
    }
}
