/*
 * Checks that a portal row takes its id, business-object id and subject from the Recurrence
 * columns when the table has them, and from the Activity columns otherwise. Both cases use a
 * one-row table built in code.
 */
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Xunit;

namespace Nortavex.Connector.Portal.Tests
{
    public class PortalRawDataTests
    {
        /// <summary>
        /// Concrete subclass so the base row reader can be built directly; it always reads row 0 of
        /// the given table.
        /// </summary>
        private sealed class Row : PortalRawDataBase
        {
            public Row(Table table) : base(0, table) { }
        }

        private static Table ActivityRow(bool withRecurrence)
        {
            var t = new Table();
            t.Columns.Add("Activity_ID", DataTypeEnum.tLong);
            t.Columns.Add("Activity_BOID", DataTypeEnum.tLong);
            t.Columns.Add("Activity_Subject", DataTypeEnum.tString);
            t.Rows.Add(1);
            t.SetValue(0, "Activity_ID", 11L);
            t.SetValue(0, "Activity_BOID", 12L);
            // The control character in this subject is expected to be gone when the subject is
            // read back.
            t.SetValue(0, "Activity_Subject", "Call\u0001 back");
            if (withRecurrence)
            {
                // These columns are added after the row already exists, then filled for that same
                // row 0.
                t.Columns.Add("Recurrence_ID", DataTypeEnum.tLong);
                t.Columns.Add("Recurrence_BOID", DataTypeEnum.tLong);
                t.Columns.Add("Recurrence_Subject", DataTypeEnum.tString);
                t.SetValue(0, "Recurrence_ID", 21L);
                t.SetValue(0, "Recurrence_BOID", 22L);
                t.SetValue(0, "Recurrence_Subject", "Weekly");
            }
            return t;
        }

        [Fact]
        public void RecurrenceColumnsWinOverTheActivityColumnsWhenTheRowHasThem()
        {
            var plain = new Row(ActivityRow(false));
            Assert.Equal((11L, 12L, "Call back"), (plain.Id, plain.Boid, plain.Subject));

            var recurring = new Row(ActivityRow(true));
            Assert.Equal((21L, 22L, "Weekly"), (recurring.Id, recurring.Boid, recurring.Subject));
        }
    }
}
