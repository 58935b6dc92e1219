/*
 * Checks the SQL that the pivot loader builds around a base query without running it. The query
 * callback records the text and then throws StopException, which the test expects, so no database
 * is needed. Dimensions become selected columns, visible measures become aggregates aliased by
 * their name, and drilldown values become WHERE conditions.
 */
using System;
using System.Collections.Generic;
using Nortavex.Controls.Pivot.Helpers;
using Nortavex.Controls.Pivot.PivotGrid;
using Xunit;

namespace Nortavex.Controls.Pivot.Tests
{
    public class LoadDataHelperTests
    {
        /// <summary>
        /// Thrown from the query callback to stop GetDataTable right after it hands over the SQL.
        /// </summary>
        private sealed class StopException : Exception
        {
        }

        [Fact]
        public void QueryGroupsByDimensionsAggregatesMeasuresAndAddsDrilldownConditions()
        {
            string sql = null;
            var dimensions = new List<DimensionSetting>
            {
                new DimensionSetting { Name = "Region", Visible = true },
                new DimensionSetting { Name = "City", Visible = false },
            };
            var measures = new List<MeasureSetting>
            {
                new MeasureSetting { Name = "Amount", Formula = Formula.SUM, Visible = true },
                new MeasureSetting { Name = "Customer", Formula = Formula.COUNT_DISTINCT, Visible = true },
            };

            // The drilldown value O'Neil must come out with its quote doubled, and City, which is
            // hidden and null, must add no condition.
            Assert.Throws<StopException>(() => LoadDataHelper.GetDataTable(dimensions, measures,
                "SELECT * FROM Sales", string.Empty, null, s => { sql = s; throw new StopException(); },
                new Dictionary<string, object> { { "Region", "O'Neil" }, { "City", null } }));

            // The hidden City is still selected, while grouping is asserted only for Region.
            Assert.Contains("Region AS 'Region'", sql);
            Assert.Contains("City AS 'City'", sql);
            Assert.Contains("SUM(Amount) AS 'Amount'", sql);
            // COUNT_DISTINCT is written as COUNT with DISTINCT inside the parentheses.
            Assert.Contains("COUNT(DISTINCT Customer) AS 'Customer'", sql);
            Assert.Contains("GROUP BY Region", sql);
            Assert.Contains("Region = 'O''Neil'", sql);
            Assert.DoesNotContain("City =", sql);
        }

        [Fact]
        public void DrilldownOnTheEmptyGroupAsksForItsNullRows()
        {
            string sql = null;
            var dimensions = new List<DimensionSetting>
            {
                new DimensionSetting { Name = "Region", Visible = true },
                new DimensionSetting { Name = "City", Visible = true },
            };
            var measures = new List<MeasureSetting> { new MeasureSetting { Name = "Amount", Formula = Formula.SUM, Visible = true } };

            Assert.Throws<StopException>(() => LoadDataHelper.GetDataTable(dimensions, measures,
                "SELECT * FROM Sales", string.Empty, null, s => { sql = s; throw new StopException(); },
                new Dictionary<string, object> { { "Region", "North" }, { "City", null } }));

            Assert.Contains("Region = 'North'", sql);
            // With City visible, its null drilldown value becomes an IS NULL test instead of an
            // equality, which the hidden City of the first test does not get.
            Assert.Contains("City IS NULL", sql);
        }

        [Fact]
        public void AggregateWrittenInTheQueryKeepsItsQuotes()
        {
            string sql = null;
            var dimensions = new List<DimensionSetting> { new DimensionSetting { Name = "Region", Visible = true } };
            // AGGREGATION_IN_QUERY takes the measure name as a finished SQL expression. Only the
            // alias copy is escaped, so 'open' stays single-quoted in the expression and becomes
            // ''open'' inside the alias.
            var measures = new List<MeasureSetting>
            {
                new MeasureSetting { Name = "SUM(CASE WHEN Status = 'open' THEN Amount END)", Formula = Formula.AGGREGATION_IN_QUERY, Visible = true },
            };

            Assert.Throws<StopException>(() => LoadDataHelper.GetDataTable(dimensions, measures,
                "SELECT * FROM Sales", string.Empty, null, s => { sql = s; throw new StopException(); }));

            Assert.Contains("SUM(CASE WHEN Status = 'open' THEN Amount END) AS 'SUM(CASE WHEN Status = ''open'' THEN Amount END)'", sql);
        }

        [Fact]
        public void NoVisibleMeasureGivesNoTableAndNoQuery()
        {
            var called = false;
            // With the only measure hidden, GetDataTable returns null and the query callback is
            // never called.
            var table = LoadDataHelper.GetDataTable(
                new List<DimensionSetting> { new DimensionSetting { Name = "Region", Visible = true } },
                new List<MeasureSetting> { new MeasureSetting { Name = "Amount", Visible = false } },
                "SELECT * FROM Sales", string.Empty, null, s => { called = true; return null; });

            Assert.Null(table);
            Assert.False(called);
        }
    }
}
