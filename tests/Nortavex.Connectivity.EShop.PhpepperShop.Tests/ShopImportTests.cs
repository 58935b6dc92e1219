/*
 * Tests the shop file readers against files written to a temporary folder: a CSV reader whose
 * records are looked up by header name, and an XML order reader whose elements are wrapped as shop
 * data. xUnit creates one instance per test, so each test writes into its own folder, which
 * Dispose removes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Nortavex.Connectivity.EShop.PhpepperShop.ImportReaders;
using Xunit;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Tests
{
	/// <summary>Reading the shop's order and customer files into shop data records.</summary>
	public sealed class ShopImportTests : IDisposable
	{
		/// <summary>
		/// A fresh GUID in the name keeps repeated or concurrent runs from sharing files.
		/// </summary>
		private readonly string folder = Path.Combine(Path.GetTempPath(), "eshop-tests-" + Guid.NewGuid().ToString("N"));

		public ShopImportTests()
		{
			Directory.CreateDirectory(folder);
		}

		public void Dispose()
		{
			// An IOException while deleting is ignored, so cleanup does not fail a test.
			try { Directory.Delete(folder, true); } catch (IOException) { }
		}

		private string Write(string name, string content)
		{
			var path = Path.Combine(folder, name);
			File.WriteAllText(path, content);
			return path;
		}

		/// <summary>
		/// Collects records until Read returns null, and closes the reader in finally even when a
		/// read throws.
		/// </summary>
		private static List<T> ReadAll<T>(ImportReader<T> reader) where T : class
		{
			var records = new List<T>();
			reader.Open();
			try
			{
				T record;
				while ((record = reader.Read()) != null)
					records.Add(record);
			}
			finally
			{
				reader.Close();
			}
			return records;
		}

		[Fact]
		public void Csv_customer_file_gives_values_by_header_name()
		{
			// The line starting with # is skipped. The quoted field keeps its semicolon, and the
			// backslash-escaped quotes come out as plain quotes, as the expected values show.
			var path = Write("customers.csv",
				"Kunden_Nr;Firma;Ort\n" +
				"# exported by the shop\n" +
				"17;\"Meier; Söhne \\\"AG\\\"\";Bern\n" +
				"18;Huber;Chur\n");

			var reader = new CsvFileReader(path);
			var records = new List<string[]>();
			reader.Open();
			try
			{
				IShopData data;
				while ((data = reader.Read()) != null)
					records.Add(new[] { data["Kunden_Nr"], data["Firma"], data["Ort"] });
			}
			finally
			{
				reader.Close();
			}

			Assert.Equal(new[] { new[] { "17", "Meier; Söhne \"AG\"", "Bern" }, new[] { "18", "Huber", "Chur" } }, records.ToArray());
		}

		[Fact]
		public void Csv_record_rejects_unknown_names_and_positional_writes()
		{
			var path = Write("customers.csv", "Kunden_Nr;Firma\n17;Meier\n");
			var reader = new CsvFileReader(path);
			reader.Open();
			try
			{
				var data = reader.Read();

				// An unknown name throws ArgumentException giving the name and the record's field
				// count, 2 here. Records are read-only: assigning a field throws
				// NotSupportedException.
				var error = Assert.Throws<ArgumentException>(() => data["Ort"]);
				Assert.Equal("Name [Ort] is not found in the imported collection. Collection has [2] elements.", error.Message);
				Assert.Throws<NotSupportedException>(() => data["Firma"] = "x");
			}
			finally
			{
				reader.Close();
			}
		}

		[Fact]
		public void Xml_order_file_gives_one_record_per_order_with_its_plain_fields()
		{
			var path = Write("orders.xml",
				"<SHOP><BESTELLUNGEN>" +
				"<BESTELLUNG><Bestellungs_ID>100</Bestellungs_ID><Rechnungsbetrag>12.50</Rechnungsbetrag><ARTIKEL><Artikel_Nr>A1</Artikel_Nr></ARTIKEL></BESTELLUNG>" +
				"<BESTELLUNG><Bestellungs_ID>101</Bestellungs_ID><Rechnungsbetrag>7.00</Rechnungsbetrag></BESTELLUNG>" +
				"</BESTELLUNGEN></SHOP>");

			// Each BESTELLUNG element becomes one record, and only its direct text children count
			// as fields.
			var orders = ReadAll(new FileSalesDocumentReader(path)).Select(e => new ImportXmlElementShopData(e)).ToList();

			Assert.Equal(new[] { "100", "101" }, orders.Select(o => o["Bestellungs_ID"]).ToArray());
			// Values stay text, so 12.50 keeps its trailing zero.
			Assert.Equal("12.50", orders[0]["Rechnungsbetrag"]);
			// The nested article element is no field of the order; it stays in the element.
			Assert.Throws<ArgumentException>(() => orders[0]["ARTIKEL"]);
			Assert.Equal("A1", (string)orders[0].XmlElement.Element("ARTIKEL").Element("Artikel_Nr"));
		}
	}
}
