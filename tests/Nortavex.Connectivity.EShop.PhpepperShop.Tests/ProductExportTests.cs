/*
 * Tests the price mapping that copies a product variant's price into the shop's record. A small
 * in-memory price calculator goes into an execution context, and a one-row table carries the
 * variant id. The mapping, built from OutArgument elements, writes shop fields that are then
 * rendered as a header line, a '|' separator and the value line. The last test instead runs the
 * whole product export with its default mappings and reads the product file uploaded to the shop.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml.Linq;
using Nortavex.Connectivity.EShop.PhpepperShop.Mapping;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Xunit;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Tests
{
	/// <summary>Exporting a product variant's price into the shop's record line.</summary>
	public class ProductExportTests
	{
		/// <summary>The prices the export asks for, by product variant.</summary>
		private sealed class Prices : IPriceCalculator
		{
			/// <summary>
			/// Keyed by product variant id. Dictionary.Add throws on a duplicate id and the indexer
			/// throws KeyNotFoundException for an unknown one, so each test must register every
			/// variant it exports, once.
			/// </summary>
			private readonly Dictionary<long, PriceInfo> prices = new Dictionary<long, PriceInfo>();

			public Prices Add(PriceInfo info, long productVariantId)
			{
				prices.Add(productVariantId, info);
				// Returns itself so registrations chain, as in new Prices().Add(offer,
				// 5).Add(plain, 6).
				return this;
			}

			public PriceInfo GetPrice(long productVariantId) => prices[productVariantId];

			/// <summary>
			/// Answers without throwing, unlike GetPrice for an unregistered id.
			/// </summary>
			public bool Contains(long productVariantId) => prices.ContainsKey(productVariantId);
		}

		/// <summary>
		/// Takes alternating name/value pairs, so the argument count must be even. Each pair
		/// becomes an OutArgument whose name attribute is the mapping's argument and whose text is
		/// the shop field: Mapping("shopPrice", "Preis") gives &lt;OutArgument
		/// name="shopPrice"&gt;Preis&lt;/OutArgument&gt;. Load validates the element, and test
		/// three relies on it throwing.
		/// </summary>
		private static ExportPrice Mapping(params string[] outArguments)
		{
			var element = new XElement("ExportPrice");
			for (var i = 0; i < outArguments.Length; i += 2)
				element.Add(new XElement("OutArgument", new XAttribute("name", outArguments[i]), outArguments[i + 1]));
			var mapping = new ExportPrice();
			mapping.Load(element);
			return mapping;
		}

		/// <summary>
		/// Runs the mapping on row 0 of a table holding only the variant id, with the calculator
		/// placed in the context under ExecutionContext.PriceCalculator. The result is the header
		/// and the values joined by '|', so one string checks the field names, their order and the
		/// values.
		/// </summary>
		private static string Export(ExportPrice mapping, IPriceCalculator prices, long productVariantId, ShopData data)
		{
			var table = new Table();
			table.Columns.Add("ProductVariant_ID", DataTypeEnum.tLong);
			table.Rows.Add(1);
			table.SetValue(0, "ProductVariant_ID", productVariantId);
			var context = new ExecutionContext();
			context.SetValue(ExecutionContext.PriceCalculator, prices);

			mapping.Execute(table, 0, data, context);

			var line = new StringBuilder();
			// The header comes from the same record, so fields set before Execute, such as
			// Artikel_Nr, appear in front of the mapped ones.
			data.AppendHeader(line);
			line.Append('|');
			data.Append(line);
			return line.ToString();
		}

		[Fact]
		public void Base_price_is_written_with_a_decimal_point()
		{
			// Variant 5 gets a single price of 12.5 whose start and end dates are left at default.
			var info = new PriceInfo(5);
			info.AddPrice(12.5m, 0, default(DateTime), default(DateTime));
			var data = new ShopData();
			// Set before the export, this field comes first in the line, and its inner quotes come
			// out doubled: A "1" is written as "A ""1""". The price is written as 12.5, with a
			// point.
			data["Artikel_Nr"] = "A \"1\"";

			var line = Export(Mapping("shopPrice", "Preis"), new Prices().Add(info, 5), 5, data);

			Assert.Equal("\"Artikel_Nr\";\"Preis\"|\"A \"\"1\"\"\";\"12.5\"", line);
		}

		[Fact]
		public void Special_offer_fields_get_the_offer_and_its_period_or_stay_empty()
		{
			var offer = new PriceInfo(5);
			offer.AddPrice(12.5m, 0, default(DateTime), default(DateTime));
			// A second price with a period makes this an offer. Preis gets 9.9 rather than 12.5,
			// Von gets the start with its time, and Bis gets the end date written as 23:59
			// although it was given as midnight.
			offer.AddPrice(9.9m, 0, new DateTime(2024, 3, 1, 8, 30, 0), new DateTime(2024, 3, 31));
			// Variant 6 has only the base price and no period.
			var plain = new PriceInfo(6);
			plain.AddPrice(12.5m, 0, default(DateTime), default(DateTime));
			var prices = new Prices().Add(offer, 5).Add(plain, 6);
			var mapping = Mapping("shopPrice", "Preis", "shopSpecialOfferStart", "Von", "shopSpecialOfferEnd", "Bis");

			Assert.Equal("\"Preis\";\"Von\";\"Bis\"|\"9.9\";\"2024-03-01 08:30:00\";\"2024-03-31 23:59:00\"", Export(mapping, prices, 5, new ShopData()));
			// With the offer fields mapped, a variant without an offer gets all three fields
			// empty. In the first test, with only shopPrice mapped, the base price was written.
			Assert.Equal("\"Preis\";\"Von\";\"Bis\"|\"\";\"\";\"\"", Export(mapping, prices, 6, new ShopData()));
		}

		[Fact]
		public void Mapping_without_its_required_shop_field_is_refused()
		{
			// Load refuses an ExportPrice element without a shopPrice OutArgument, even when other
			// arguments are present.
			var error = Assert.Throws<ArgumentException>(() => Mapping("shopSpecialOfferStart", "Von"));
			Assert.Equal("ExportPrice configuration element requires [OutArgument] element with name [shopPrice]", error.Message);
		}

		[Fact]
		public void The_product_export_with_the_default_mappings_sends_the_price_of_a_product_without_an_offer()
		{
			// Uses the import tests' shared setup and a connector with an empty Mappings element,
			// so the export falls back to its default mappings.
			EShopImportTests.Start();
			EShopImportTests.Connector("<Connector><Mappings/></Connector>");
			// Product A1 of the shop (its own variant), active, in the shop's category Tools, at CHF 24.25 with no special offer.
			LoggedInPortal.Rows("SELECT * FROM tProducts", "Product_ID, ProductVariant_ID, ProductVariant_Product_ID, Product_Code, ProductVariant_Code, Caption_Caption, Description_Description, " +
				"Product_Active, ProductVariant_Active, ProductVariant_WarehouseManaged, ProductVariantShop_ActiveFrom, ProductVariantShop_ActiveUntil",
				50L, 50L, 0L, "A1", "A1", "Hammer", "", true, true, false, default(DateTime), default(DateTime));
			// The category tree row and its assignment to variant 50, with the code Tools.
			LoggedInPortal.Rows("FROM tPrunedTree", "TreeLevel, AssignmentCount, Dimension_ID, Dimension_Code", 0L, 1L, 70L, "Tools");
			LoggedInPortal.Rows("SELECT ItemAdditionalRelation_Item_ID AS ProductVariant_ID", "ProductVariant_ID, Product_ID, Dimension_Code", 50L, 50L, "Tools");
			// Its sales price (the discount and debtor price queries, not read by the product file, get the same row).
			LoggedInPortal.Rows("FROM terpDiscounts", "Discount_BOID, Discount_Currency_ID, Discount_ProductVariant_ID, Discount_Quantity, Discount_Discount01, Discount_ValidFrom, Discount_ValidUntil",
				Nortavex.Business.Constants.Products.Objects.ProductSalesPrice.Id, 1L, 50L, 0m, 24.25m, default(DateTime), default(DateTime));

			// The export comes from the container and is initialised before ExportProducts runs.
			var export = ContainerFactory.GetItem<IEShopExport>();
			export.Initialize();
			export.ExportProducts();

			// The product file sent to the shop: its header, then the product's line.
			var lines = Encoding.UTF8.GetString(EShopImportTests.ShopClient.Shop.Uploaded["shop/Admin/caller/cli_datenaustausch/set_artikel_inp.csv"]).Split('\n');
			// Locates the Preis column by its position in the header line and reads the product
			// line at that position, so the check does not depend on the column order of the
			// default mappings.
			Assert.Equal("\"24.25\"", lines[1].Split(';')[Array.IndexOf(lines[0].Split(';'), "\"Preis\"")]);
		}
	}
}
