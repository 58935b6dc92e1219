/*
 * Tests the warehouse stock mapping, configured with the shop field Lager and the calculation
 * Available. A fixed calculator in the execution context supplies the quantity, and the mapping
 * writes one value into the shop record, or 0 for a variant the warehouse does not manage.
 */
using System.Text;
using System.Xml.Linq;
using Nortavex.Connectivity.EShop.PhpepperShop.Mapping;
using Nortavex.Connectivity.EShop.PhpepperShop.StockQuantities;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Xunit;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Tests
{
	/// <summary>Exporting a product variant's warehouse stock into the shop's record line.</summary>
	public class StockExportTests
	{
		// The warehouse query needs a portal; the quantity per variant and calculation is given here.
		private sealed class Stock : StockQuantityCalculator
		{
			/// <summary>
			/// The base gets null, and Calculate below is overridden, so no warehouse query runs.
			/// </summary>
			public Stock() : base(null) { }

			public override decimal Calculate(long productVariantId, StockQuantityCalculationType calculationType)
			{
				// Only variant 5 with the Available calculation gives 12.5; every other case gives
				// -1, so a wrong id or calculation would show as -1 in the output.
				return productVariantId == 5 && calculationType == StockQuantityCalculationType.Available ? 12.5m : -1m;
			}
		}

		private static string Export(long productVariantId, bool managed)
		{
			var element = new XElement("ExportProductWarehouseStock",
				new XElement("OutArgument", new XAttribute("name", "shopName"), "Lager"),
				new XElement("InArgument", new XAttribute("name", "quantityCalculation"), "Available"));
			var mapping = new ExportProductWarehouseStock(null);
			mapping.Load(element);
			var table = new Table();
			table.Columns.Add("ProductVariant_ID", DataTypeEnum.tLong);
			table.Columns.Add("ProductVariant_WarehouseManaged", DataTypeEnum.tBoolean);
			table.Rows.Add(1);
			table.SetValue(0, "ProductVariant_ID", productVariantId);
			// The managed flag decides between the calculated quantity and 0.
			table.SetValue(0, "ProductVariant_WarehouseManaged", managed);
			var context = new ExecutionContext();
			context.SetValue(ExecutionContext.StockQuantityCalculator, new Stock());
			var data = new ShopData();
			mapping.Execute(table, 0, data, context);
			var line = new StringBuilder();
			// Only the values are appended, without a header line.
			data.Append(line);
			return line.ToString();
		}

		[Fact]
		public void Stock_of_a_managed_variant_is_written_with_the_configured_calculation()
		{
			Assert.Equal("\"12.5\"", Export(5, true));
			// A variant the warehouse does not manage exports no stock.
			Assert.Equal("\"0\"", Export(5, false));
		}
	}
}
