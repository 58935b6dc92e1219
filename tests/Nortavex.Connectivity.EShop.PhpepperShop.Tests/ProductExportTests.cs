using System;
using System.Collections.Generic;
using System.Text;
using System.Xml.Linq;
using Nortavex.Connectivity.EShop.PhpepperShop.Mapping;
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
			private readonly Dictionary<long, PriceInfo> prices = new Dictionary<long, PriceInfo>();

			public Prices Add(PriceInfo info, long productVariantId)
			{
				prices.Add(productVariantId, info);
				return this;
			}

			public PriceInfo GetPrice(long productVariantId) => prices[productVariantId];

			public bool Contains(long productVariantId) => prices.ContainsKey(productVariantId);
		}

		private static ExportPrice Mapping(params string[] outArguments)
		{
			var element = new XElement("ExportPrice");
			for (var i = 0; i < outArguments.Length; i += 2)
				element.Add(new XElement("OutArgument", new XAttribute("name", outArguments[i]), outArguments[i + 1]));
			var mapping = new ExportPrice();
			mapping.Load(element);
			return mapping;
		}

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
			data.AppendHeader(line);
			line.Append('|');
			data.Append(line);
			return line.ToString();
		}

		[Fact]
		public void Base_price_is_written_with_a_decimal_point()
		{
			var info = new PriceInfo(5);
			info.AddPrice(12.5m, 0, default(DateTime), default(DateTime));
			var data = new ShopData();
			data["Artikel_Nr"] = "A \"1\"";

			var line = Export(Mapping("shopPrice", "Preis"), new Prices().Add(info, 5), 5, data);

			Assert.Equal("\"Artikel_Nr\";\"Preis\"|\"A \"\"1\"\"\";\"12.5\"", line);
		}

		[Fact]
		public void Special_offer_fields_get_the_offer_and_its_period_or_stay_empty()
		{
			var offer = new PriceInfo(5);
			offer.AddPrice(12.5m, 0, default(DateTime), default(DateTime));
			offer.AddPrice(9.9m, 0, new DateTime(2024, 3, 1, 8, 30, 0), new DateTime(2024, 3, 31));
			var plain = new PriceInfo(6);
			plain.AddPrice(12.5m, 0, default(DateTime), default(DateTime));
			var prices = new Prices().Add(offer, 5).Add(plain, 6);
			var mapping = Mapping("shopPrice", "Preis", "shopSpecialOfferStart", "Von", "shopSpecialOfferEnd", "Bis");

			Assert.Equal("\"Preis\";\"Von\";\"Bis\"|\"9.9\";\"2024-03-01 08:30:00\";\"2024-03-31 23:59:00\"", Export(mapping, prices, 5, new ShopData()));
			Assert.Equal("\"Preis\";\"Von\";\"Bis\"|\"\";\"\";\"\"", Export(mapping, prices, 6, new ShopData()));
		}

		[Fact]
		public void Mapping_without_its_required_shop_field_is_refused()
		{
			var error = Assert.Throws<ArgumentException>(() => Mapping("shopSpecialOfferStart", "Von"));
			Assert.Equal("ExportPrice configuration element requires [OutArgument] element with name [shopPrice]", error.Message);
		}
	}
}
