/*
 * Checks that a preview template is rendered with its item row and named supplementary rows, with
 * values HTML-encoded.
 */
using System.Collections.Generic;
using System.Linq;
using Nortavex.BW2Client.Extensions;
using Nortavex.HtmlRazorEngine;
using Nortavex.Previews.Previewer.Html.Razor;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Xunit;

namespace Nortavex.Previews.Tests
{
    public class RazorPreviewTests
    {
        /// <summary>
        /// Builds a one-column table with one row per name.
        /// </summary>
        private static IEnumerable<ITableRow> Rows(params string[] names)
        {
            var table = new Table();
            table.Columns.Add("Name", DataTypeEnum.tString);
            // Adds the given number of empty rows, which SetValue then fills by index.
            table.Rows.Add(names.Length);
            for (var i = 0; i < names.Length; i++)
                table.SetValue(i, "Name", names[i]);
            return table.GetTableRows().ToList();
        }

        [Fact]
        public void PreviewIsRenderedFromItsTemplateWithTheItemAndItsSupplementaryRows()
        {
            var engine = new RazorEngine();
            var template = engine.CompileTemplate<PreviewModel>(
                "<h1>@Model[\"Name\"]</h1><ul>@foreach (var line in Model.GetItems(\"Lines\")) {<li>@line[\"Name\"]</li>}</ul>");
            // The first row is the item and "Lines" names the supplementary rows that the template
            // reads with GetItems.
            var model = new PreviewModel(null, Rows("Tom & Jerry").First(), new Dictionary<string, IEnumerable<ITableRow>> { ["Lines"] = Rows("Cheese", "Milk") });

            // "&" comes out as "&amp;", and the supplementary rows render in their table order.
            Assert.Equal("<h1>Tom &amp; Jerry</h1><ul><li>Cheese</li><li>Milk</li></ul>", engine.Render(template, model));
        }
    }
}
