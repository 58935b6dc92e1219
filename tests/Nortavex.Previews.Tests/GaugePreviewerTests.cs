/*
 * Checks that the gauge preview reads its value from the first row of the table returned for its
 * query.
 */
using System.Threading.Tasks;
using Moq;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer.Gauge;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Xunit;

namespace Nortavex.Previews.Tests
{
    public class GaugePreviewerTests
    {
        /// <summary>
        /// Subclass that exposes the protected GetModel to the test.
        /// </summary>
        private class Gauge : GaugePreviewer
        {
            public Task<float> Model() => GetModel();
        }

        [Fact]
        public async Task GaugeShowsTheValueFieldOfTheFirstRowOfItsQuery()
        {
            var sql = new SQLInfo();
            var table = new Table();
            table.Columns.Add("Amount", DataTypeEnum.tDecimal);
            // Two rows, 42.5 and 7; only the first row's Amount may be used.
            table.Rows.Add(2);
            table.SetValue(0, "Amount", 42.5m);
            table.SetValue(1, "Amount", 7m);
            var provider = new Mock<IPreviewDataProvider>();
            // The preview turns its SQLInfo into text through GetSQL and then loads a table with
            // that same text, so both mocks must agree on the string.
            provider.Setup(p => p.GetSQL(sql)).Returns("SELECT Amount FROM Sales");
            provider.Setup(p => p.GetTableAsync("SELECT Amount FROM Sales")).ReturnsAsync(table);
            var gauge = new Gauge();
            gauge.Init(provider.Object, new PreviewInfo { ViewType = new ViewGaugeInfo { SQL = sql, MinValue = 0, MaxValue = 100, ValueFieldName = "Amount" } });

            // The decimal 42.5 comes back as the float model; the 0..100 range does not affect a
            // value inside it.
            Assert.Equal(42.5f, await gauge.Model());
        }
    }
}
