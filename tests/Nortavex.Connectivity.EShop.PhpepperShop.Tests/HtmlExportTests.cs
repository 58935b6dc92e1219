/*
 * Checks that ExportAsHtml, loaded with a column name and a shop field name, reads the column from
 * a one-row Table and writes an HTML fragment into the ShopData field. The fragment escapes & as
 * &amp; and has no <html wrapper.
 */
using System.Xml.Linq;
using Nortavex.Connectivity.EShop.PhpepperShop.Mapping;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Xunit;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Tests
{
	/// <summary>Exporting a formatted-text column into the shop as HTML.</summary>
	public class HtmlExportTests
	{
		[Fact]
		public void Plain_text_column_is_exported_as_an_html_fragment()
		{
			var mapping = new ExportAsHtml();
			mapping.Load(new XElement("ExportAsHtml",
				new XElement("InArgument", new XAttribute("name", "primeName"), "Product_Description"),
				new XElement("OutArgument", new XAttribute("name", "shopName"), "Beschreibung")));
			var table = new Table();
			table.Columns.Add("Product_Description", DataTypeEnum.tString);
			table.Rows.Add(1);
			table.SetValue(0, "Product_Description", "Tom & Jerry");
			var data = new ShopData();

			mapping.Execute(table, 0, data, new ExecutionContext());

			Assert.Contains("Tom &amp; Jerry", data["Beschreibung"]);
			Assert.DoesNotContain("<html", data["Beschreibung"]);
		}
	}
}
