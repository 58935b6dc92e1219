/*
 * Checks typed reads of table rows. A table with string, long and date columns gets two rows and
 * only the first is filled, so the second shows what empty cells read as.
 */
using System;
using System.Linq;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Xunit;

namespace Nortavex.BW2Client.Extensions.Tests
{
    public class TableRowTests
    {
        private static Table NewTable()
        {
            var table = new Table();
            table.Columns.Add("Name", DataTypeEnum.tString);
            table.Columns.Add("Amount", DataTypeEnum.tLong);
            table.Columns.Add("Due", DataTypeEnum.tDate);
            table.Rows.Add(2);
            table.SetValue(0, "Name", "Invoice");
            table.SetValue(0, "Amount", 42L);
            table.SetValue(0, "Due", new DateTime(2026, 12, 31));
            return table;
        }

        [Fact]
        public void RowsReadTheTableValues()
        {
            // GetTableRows yields rows in table order, so First is the filled row.
            var row = NewTable().GetTableRows().First();

            Assert.Equal("Invoice", row.AsString("Name"));
            Assert.Equal(42L, row.AsInt64("Amount"));
            Assert.Equal(new DateTime(2026, 12, 31), row.AsNullableDateTime("Due"));
        }

        [Fact]
        public void EmptyCellsReadAsDefaults()
        {
            var rows = NewTable().GetTableRows().ToList();
            var empty = rows[1];

            Assert.Equal(2, rows.Count);
            // An empty cell reads as null through the indexer and the nullable reader, but as the
            // type's default through AsInt64.
            Assert.Null(empty["Name"]);
            Assert.Equal(0L, empty.AsInt64("Amount"));
            Assert.Null(empty.AsNullableDateTime("Due"));
        }
    }
}
