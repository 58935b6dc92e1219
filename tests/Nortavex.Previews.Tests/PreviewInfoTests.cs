using Nortavex.Controls.ListOfItems.Grid;
using Nortavex.Previews.Models;
using Nortavex.Utils;
using Xunit;

namespace Nortavex.Previews.Tests
{
    public class PreviewInfoTests
    {
        [Fact]
        public void GridPreviewWithDateFiltersIsReadFromItsXml()
        {
            var xml = "<PreviewInfo xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'><Name>Invoices</Name>"
                + "<ViewType xsi:type='ViewGridInfo'><Filters>"
                + "<ViewGridColumnFilterInfo xsi:type='ViewGridColumnDateFilterInfo'><FieldName>Due</FieldName></ViewGridColumnFilterInfo>"
                + "<ViewGridColumnFilterInfo xsi:type='ViewGridColumnDateFilterInfo'><FieldName>Paid</FieldName><Options>Today Yesterday</Options></ViewGridColumnFilterInfo>"
                + "</Filters></ViewType></PreviewInfo>";

            var filters = ((ViewGridInfo)xml.Deserialize<PreviewInfo>().ViewType).Filters;

            Assert.Equal(DateFilterOptions.Interval, ((ViewGridColumnDateFilterInfo)filters[0]).Options);
            Assert.Equal(DateFilterOptions.Today | DateFilterOptions.Yesterday, ((ViewGridColumnDateFilterInfo)filters[1]).Options);
        }
    }
}
