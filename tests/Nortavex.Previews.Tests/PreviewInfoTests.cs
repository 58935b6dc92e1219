/*
 * Tests that grid previews with column filters are read from XML and written back, with each
 * filter kept as its derived type via xsi:type.
 */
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
            // The xsi:type attributes choose the derived ViewType and filter classes; the first
            // filter has no Options and the second lists two.
            var xml = "<PreviewInfo xmlns:xsi='http://www.w3.org/2001/XMLSchema-instance'><Name>Invoices</Name>"
                + "<ViewType xsi:type='ViewGridInfo'><Filters>"
                + "<ViewGridColumnFilterInfo xsi:type='ViewGridColumnDateFilterInfo'><FieldName>Due</FieldName></ViewGridColumnFilterInfo>"
                + "<ViewGridColumnFilterInfo xsi:type='ViewGridColumnDateFilterInfo'><FieldName>Paid</FieldName><Options>Today Yesterday</Options></ViewGridColumnFilterInfo>"
                + "</Filters></ViewType></PreviewInfo>";

            var filters = ((ViewGridInfo)xml.Deserialize<PreviewInfo>().ViewType).Filters;

            // A filter with no Options element ends up with Interval.
            Assert.Equal(DateFilterOptions.Interval, ((ViewGridColumnDateFilterInfo)filters[0]).Options);
            // The space-separated list "Today Yesterday" is read as both flags combined.
            Assert.Equal(DateFilterOptions.Today | DateFilterOptions.Yesterday, ((ViewGridColumnDateFilterInfo)filters[1]).Options);
        }

        [Fact]
        public void GridPreviewWithNumberAndFileTypeFiltersIsSavedAndReadBack()
        {
            var preview = new PreviewInfo
            {
                Name = "Documents",
                ViewType = new ViewGridInfo
                {
                    Filters = new System.Collections.Generic.List<ViewGridColumnFilterInfo>
                    {
                        new ViewGridColumnNumberFilterInfo { FieldName = "Number", FilterFormCaption = "Number" },
                        new ViewGridColumnFileTypeFilterInfo { FieldName = "Document_Type", FilterFormCaption = "Type" },
                    },
                },
            };

            // Serializes and then deserializes, so the number and file-type filters and their
            // captions must survive both directions.
            var filters = ((ViewGridInfo)preview.Serialize().Deserialize<PreviewInfo>().ViewType).Filters;

            // IsType requires the exact type, so a filter read back as its base class fails here.
            Assert.Equal("Number", Assert.IsType<ViewGridColumnNumberFilterInfo>(filters[0]).FilterFormCaption);
            Assert.Equal("Type", Assert.IsType<ViewGridColumnFileTypeFilterInfo>(filters[1]).FilterFormCaption);
        }
    }
}
