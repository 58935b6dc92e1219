/*
 * Tests readers and conversions together: CSV files read in blocks, CSV without a header row,
 * invalid CSV settings, locking and renaming a file while reading, XML passed through, empty Excel
 * rows, and the import option default. Run follows an import's loop. It opens the reader unless it
 * is already open, and for each block it sets the input, converts, keeps each successful document
 * and confirms. It confirms once more after the last block.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

namespace Nortavex.Connectivity.DataImport.Tests
{
	public class ReaderConversionTests
	{
		/// <summary>Reads and converts like an import run, returning each converted document.</summary>
		private static List<XDocument> Run(Reader reader, Conversion conversion)
		{
			var documents = new List<XDocument>();
			using (reader)
			{
				// The rename test opens the reader itself to check the lock, so Run must not open
				// it again.
				if (!reader.Opened)
					reader.Open();
				while (reader.ReadNext())
				{
					conversion.SetInputData(reader.Data);
					if (conversion.Convert())
						documents.Add(conversion.XMLData);
					reader.Confirm();
				}
				// The final Confirm after the loop; the rename test expects the file renamed once
				// Run returns.
				reader.Confirm();
			}
			return documents;
		}

		/// <summary>
		/// Attribute values in document order; the attribute names are not compared.
		/// </summary>
		private static string[] Row(XElement element) => element.Attributes().Select(a => a.Value).ToArray();

		[Fact]
		public void Csv_file_read_in_blocks_converts_every_row_under_the_first_files_header()
		{
			using (var files = new ImportFiles())
			{
				// With BlockSize 2, the first block holds the header line and Muster, and the
				// second holds the quoted "Meier; AG" with Huber. Every document still carries the
				// header read from the first block.
				var path = files.Write("accounts.csv", "Name;City\nMuster;Bern\n\"Meier; AG\";Basel\nHuber;Chur\n");
				var config = ImportFiles.Config(path, new[] { new XElement("BlockSize", 2) });

				var documents = Run(new TextFileReader(config), new CSVConversion(config));

				Assert.Equal(2, documents.Count);
				Assert.All(documents, d => Assert.Equal(new[] { "Name", "City" }, Row(d.Root.Element("header"))));
				Assert.Equal(new[] { "Muster", "Bern" }, Row(documents[0].Root.Elements("item").Single()));
				Assert.Equal(new[] { new[] { "Meier; AG", "Basel" }, new[] { "Huber", "Chur" } }, documents[1].Root.Elements("item").Select(Row).ToArray());
				Assert.Equal("Csv", (string)documents[0].Root.Attribute("Name"));
			}
		}

		[Fact]
		public void Csv_without_header_row_gets_numbered_columns_and_the_configured_separator()
		{
			using (var files = new ImportFiles())
			{
				// The "# comment" line is not among the expected items, so it is skipped.
				var path = files.Write("plain.csv", "a,b,c\n# comment\nd,e,f\n");
				var config = ImportFiles.Config(path, conversion: new[] { new XElement("Separator", ","), new XElement("ColumnNamesInFirstRow", false) });

				var document = Run(new TextFileReader(config), new CSVConversion(config)).Single();

				// Without a header row, column names are numbered with three digits.
				Assert.Equal(new[] { "Column001", "Column002", "Column003" }, Row(document.Root.Element("header")));
				Assert.Equal(new[] { new[] { "a", "b", "c" }, new[] { "d", "e", "f" } }, document.Root.Elements("item").Select(Row).ToArray());
			}
		}

		[Theory]
		[InlineData("Separator", "", "CSV Separator should not be empty")]
		[InlineData("TextQualifier", "''", "CSV TextQualifier should be a single char. [''] is an invalid value")]
		[InlineData("ColumnNamesInFirstRow", "yes", "Wrong value of the configuration element [ColumnNamesInFirstRow]. [yes] cannot be parsed to a boolean")]
		public void Invalid_csv_settings_are_rejected(string element, string value, string message)
		{
			// The file need not exist; the settings are checked in the conversion's constructor.
			var config = ImportFiles.Config("x.csv", conversion: new[] { new XElement(element, value) });

			var error = Assert.Throws<ArgumentException>(() => new CSVConversion(config));
			Assert.Equal(message, error.Message);
		}

		[Fact]
		public void Renamed_file_is_locked_while_read_and_renamed_by_the_pattern_once_all_is_read()
		{
			using (var files = new ImportFiles())
			{
				var path = files.Write("orders.csv", "Nr\n1\n");
				// The pattern's placeholders turn orders.csv into orders_done.csv.
				var config = ImportFiles.Config(path, new[] { new XElement("RenameFile", "{filename}_done{extension}") });
				var reader = new TextFileReader(config);

				reader.Open();
				// While open, the file is gone under its own name, and exactly one
				// orders.csv.*.locked file exists.
				Assert.False(File.Exists(path));
				Assert.Single(Directory.GetFiles(files.Folder, "orders.csv.*.locked"));
				Run(reader, new CSVConversion(config));

				// After Run, only the renamed file remains in the folder.
				Assert.Equal(new[] { Path.Combine(files.Folder, "orders_done.csv") }, Directory.GetFiles(files.Folder));
			}
		}

		[Fact]
		public void Xml_file_is_passed_on_as_it_is()
		{
			using (var files = new ImportFiles())
			{
				var path = files.Write("items.xml", "<Items><Item Name=\"A\" /></Items>");
				var config = ImportFiles.Config(path);

				var document = Run(new XMLFileReader(config), new XMLConversion(config)).Single();

				Assert.Equal("A", (string)document.Root.Element("Item").Attribute("Name"));
			}
		}

		[Fact]
		public void Excel_sheet_rows_with_only_empty_cells_are_skipped()
		{
			var table = new DataTable();
			table.Columns.Add("Name");
			table.Columns.Add("City");
			table.Rows.Add("Muster", "Bern");
			// A row of only empty cells is skipped, while a row with one empty cell is kept, with
			// "" in that cell.
			table.Rows.Add("", "");
			table.Rows.Add("Huber", "");
			var data = new DataSet();
			data.Tables.Add(table);
			var conversion = new ExcelConversion(ImportFiles.Config("x.xlsx"));

			conversion.SetInputData(data);
			Assert.True(conversion.Convert());

			Assert.Equal(new[] { "Name", "City" }, Row(conversion.XMLData.Root.Element("header")));
			Assert.Equal(new[] { new[] { "Muster", "Bern" }, new[] { "Huber", "" } }, conversion.XMLData.Root.Elements("item").Select(Row).ToArray());
		}

		[Fact]
		public void Import_option_defaults_to_override_and_is_read_ignoring_case()
		{
			var config = new DataImportConfig();
			// A config built without XML defaults to OverrideExistingData.
			Assert.Equal(ImportOption.OverrideExistingData, config.Option);

			// The option value is matched without regard to case.
			config = new DataImportConfig(new XElement("Import", new XAttribute("name", ""), new XElement("CreateUpdateOption", "ignoreexistingdata")));
			Assert.Equal(ImportOption.IgnoreExistingData, config.Option);
		}
	}
}
