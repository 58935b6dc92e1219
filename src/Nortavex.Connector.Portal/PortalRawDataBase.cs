/*
 * Wraps one row of a portal table and reads typed values from it by column name. Id, Boid and
 * Subject take the Recurrence_ column when the table has one and otherwise fall back to the
 * Activity_ column. Item classes built on this type therefore see recurrence rows and plain
 * activity rows through the same members.
 */
using System;
using OblaTec.BW2Browser.Tools;
using Nortavex.Utils;
using Nortavex.Diagnostics;

namespace Nortavex.Connector.Portal
{
    public abstract class PortalRawDataBase
    {
        public PortalRawDataBase(int rowIndex, Table table)
        {
            if (table == null)
            {
                throw new ArgumentNullException(nameof(table));
            }

            // The row index is checked once here so that every getter can read Table at RowIndex.
            // With 5 rows, indexes 0 to 4 pass and 5 throws.
            if (rowIndex < 0 || rowIndex >= table.RowCount)
            {
                throw new ArgumentOutOfRangeException(
                    $"rowIndex should point to a valid table row. Expecting value between {0} and {table.RowCount - 1}. Actual value {rowIndex}");
            }

            RowIndex = rowIndex;
            Table = table;
        }

        public int RowIndex { get; private set; }
        public Table Table { get; private set; }

        public long Boid
        {
            get
            {
                // The Columns lookup serves as a presence test: a table that carries recurrence
                // columns identifies the row by its recurrence BOID.
                if (!this.Table.Columns["Recurrence_BOID"])
                {
                    return this.GetLong("Activity_BOID");
                }

                return this.GetLong("Recurrence_BOID");
            }
        }

        public long Id
        {
            get
            {
                if (!this.Table.Columns["Recurrence_ID"])
                {
                    return this.GetLong("Activity_ID");
                }

                return this.GetLong("Recurrence_ID");
            }
        }

        public string Subject
        {
            get
            {
                if (!this.Table.Columns["Recurrence_Subject"])
                {
                    return this.GetStringRemoveInvalidChars("Activity_Subject");
                }

                return this.GetStringRemoveInvalidChars("Recurrence_Subject");
            }
        }

        /// <summary>
        /// The getters convert with System.Convert, so a stored value that cannot become the
        /// requested type throws from Convert.
        /// </summary>
        public bool GetBoolean(string columnName) => Convert.ToBoolean(Table.GetValue(RowIndex, columnName));

        public byte GetByte(string columnName) => Convert.ToByte(Table.GetValue(RowIndex, columnName));

        public DateTime GetDate(string columnName) => Convert.ToDateTime(Table.GetValue(RowIndex, columnName));

        public int GetInteger(string columnName) => Convert.ToInt32(Table.GetValue(RowIndex, columnName));

        public long GetLong(string columnName) => Convert.ToInt64(Table.GetValue(RowIndex, columnName));

        public string GetStringRemoveInvalidChars(string columnName)
        {
            var val = Convert.ToString(Table.GetValue(RowIndex, columnName));
            // Characters invalid in XML are stripped first, then characters invalid in UTF-8.
            // GetString returns the converted text without this cleaning.
            return val.RemoveInvalidXmlChars().RemoveInvalidUtf8Chars();                
        }
        
        public string GetString(string columnName) => Convert.ToString(Table.GetValue(RowIndex, columnName));
    }
}
