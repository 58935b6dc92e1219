/*
 * Tests the CSV conversions that turn construction project rows into an XML document of project
 * elements with details, categories, company roles and contact roles. Each test names the
 * conversion in an import config. It writes a header line of placeholder names C0, C1 and so on,
 * then the data rows, as semicolon-separated UTF-8 text into a memory stream. It then runs Convert
 * and inspects XMLData. The tests place each value by column index in an otherwise empty row, so
 * every index used here is tied to the conversion's column layout.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using Xunit;

namespace Nortavex.Connectivity.DataImport.Business.Tests
{
	public class ConstructionProjectConversionTests
	{
		/// <summary>
		/// Width of the 215-column layout; the header built in Convert and each Row() have exactly
		/// this many fields.
		/// </summary>
		private const int Columns = 215;

		/// <summary>Converts a header row and the given data rows (semicolon separated) like an import run.</summary>
		private static XDocument Convert(params string[][] rows)
		{
			var config = new DataImportConfig(new XElement("Import", new XAttribute("name", "Test"),
				new XElement("Gateway", new XAttribute("name", "ConstructionProjects")),
				new XElement("Reader", new XAttribute("name", "File")),
				new XElement("Conversion", new XAttribute("name", "BindexisNew"))));
			var conversion = new ConstructionProjectBindexisNewCSVConversion(config);
			var text = new StringBuilder();
			// Placeholder header names; the tests set values only by index.
			text.AppendLine(string.Join(";", Enumerable.Range(0, Columns).Select(i => "C" + i)));
			foreach (var row in rows)
				text.AppendLine(string.Join(";", row));
			conversion.SetInputData(new MemoryStream(Encoding.UTF8.GetBytes(text.ToString())));
			// The conversion must report success for these rows, and the test stops here
			// otherwise.
			Assert.True(conversion.Convert());
			return conversion.XMLData;
		}

		/// <summary>
		/// The smallest row the tests build on: project id at 0, title at 41, postcode at 43 and
		/// town at 44. Every other field is empty.
		/// </summary>
		private static string[] Row()
		{
			var row = Enumerable.Repeat("", Columns).ToArray();
			row[0] = "P-7";
			row[41] = "Neubau Schulhaus";
			row[43] = "3000";
			row[44] = "Bern";
			return row;
		}

		[Fact]
		public void Bindexis_row_becomes_a_project_with_cost_details_categories_and_company_roles()
		{
			var row = Row();
			// The text "3 Mio CHF" is expected to become the value 3000000.
			row[53] = "3 Mio CHF";
			row[54] = "2024-05-01";
			row[113] = "D1"; row[114] = "Heizung";
			// A detail pair with an empty code; only D1:Heizung is expected in the output, so this
			// pair is dropped.
			row[115] = ""; row[116] = "ignored";
			// A category with a third column: "Bau" is prefixed to both code and name, giving
			// "Bau:K1" and "Bau:Schulen". The second category has no third value and keeps its
			// plain code and name.
			row[68] = "K1"; row[69] = "Schulen"; row[70] = "Bau";
			row[71] = "K2"; row[72] = "Turnhallen";
			row[1] = "A-1"; row[2] = "Gemeinde Bern";  // client block (role 1010)
			row[21] = "A-2"; row[22] = "Muster Architekten"; row[25] = "3011"; // architect block (role 2020)

			var project = Convert(row).Root.Elements("project").Single();

			Assert.Equal("P-7", (string)project.Attribute("externid"));
			Assert.Equal("Neubau Schulhaus", (string)project.Attribute("title"));
			Assert.Equal("3000000", (string)project.Attribute("value"));
			Assert.Equal("2024-05-01", (string)project.Attribute("startdate"));
			Assert.Equal(new[] { "D1:Heizung" }, project.Elements("projectdetail").Select(d => d.Attribute("detailtype_code").Value + ":" + d.Attribute("detailtype_name").Value).ToArray());
			Assert.Equal(new[] { "Bau:K1|Bau:Schulen", "K2|Turnhallen" }, project.Elements("projectcategory").Select(c => c.Attribute("category_code").Value + "|" + c.Attribute("category_name").Value).ToArray());
			var roles = project.Elements("companyrole").ToArray();
			// Roles come out with the architect block (2020) before the client block (1010), the
			// reverse of their column order.
			Assert.Equal(new[] { "2020", "1010" }, roles.Select(r => (string)r.Attribute("roletype_code")).ToArray());
			Assert.Equal("Muster Architekten", (string)roles[0].Element("company").Attribute("name1"));
			Assert.Equal("3011", (string)roles[0].Element("company").Attribute("postcode"));
			Assert.Equal("A-1", (string)roles[1].Element("company").Attribute("id"));
		}

		[Fact]
		public void Baublatt_developer_gives_its_company_address_and_contact_person_from_their_columns()
		{
			// This conversion uses a 175-column layout.
			var row = Enumerable.Repeat("", 175).ToArray();
			row[0] = "B-7"; row[66] = "Neubau Werkhof";
			row[77] = "1"; row[78] = "4"; // basement floors, attic floors
			row[1] = "A-9"; row[2] = "Firma"; row[4] = "Bau AG"; // developer 1: id, salutation, name
			row[6] = "Werkstrasse 5"; row[7] = "Postfach 12"; row[8] = "3000"; row[9] = "Bern"; row[10] = "1";
			row[12] = "031 123"; row[15] = "info@bau.example"; row[16] = "https://bau.example";
			row[17] = "Herr Max Muster"; // contact person
			var config = new DataImportConfig(new XElement("Import", new XAttribute("name", "Test"),
				new XElement("Gateway", new XAttribute("name", "ConstructionProjects")),
				new XElement("Reader", new XAttribute("name", "File")),
				new XElement("Conversion", new XAttribute("name", "ConstructionProjectCSVConversion"))));
			var conversion = new ConstructionProjectCSVConversion(config);
			// Lines end in a bare newline, and the header is built to the row's own length.
			var text = string.Join(";", Enumerable.Range(0, row.Length).Select(i => "C" + i)) + "\n" + string.Join(";", row) + "\n";
			conversion.SetInputData(new MemoryStream(Encoding.UTF8.GetBytes(text)));

			Assert.True(conversion.Convert());

			var project = conversion.XMLData.Root.Elements("project").Single();
			var company = project.Element("companyrole").Element("company");
			Assert.Equal("Bau AG|Werkstrasse 5|Postfach 12|3000|Bern|1|031 123|info@bau.example|https://bau.example",
				string.Join("|", new[] { "name1", "street", "pobox", "postcode", "town", "language_id", "phone", "email", "website" }.Select(a => (string)company.Attribute(a))));
			var contact = project.Element("contactrole").Element("contact");
			// The salutation "Herr" is split off the contact text, and the rest becomes the last
			// name.
			Assert.Equal("Herr|Max Muster|1", (string)contact.Attribute("salutation_name") + "|" + (string)contact.Attribute("lastname") + "|" + (string)contact.Attribute("language_id"));
			// storeys takes column 78 and storeysbellow takes column 77.
			Assert.Equal("4|1", (string)project.Attribute("storeys") + "|" + (string)project.Attribute("storeysbellow"));
		}

		[Fact]
		public void Bindexis_cost_and_date_that_do_not_parse_are_left_empty_and_reported()
		{
			var row = Row();
			// Cost and date values that cannot be parsed.
			row[53] = "about 3";
			row[54] = "soon";
			var config = new DataImportConfig(new XElement("Import", new XAttribute("name", "Test"),
				new XElement("Gateway", new XAttribute("name", "ConstructionProjects")),
				new XElement("Reader", new XAttribute("name", "File")),
				new XElement("Conversion", new XAttribute("name", "BindexisNew"))));
			var conversion = new ConstructionProjectBindexisNewCSVConversion(config);
			var errors = 0;
			// Counts the error reports; one is expected for each of the two bad fields.
			conversion.OnError += document => errors++;
			var text = string.Join(";", Enumerable.Range(0, Columns).Select(i => "C" + i)) + "\n" + string.Join(";", row) + "\n";
			conversion.SetInputData(new MemoryStream(Encoding.UTF8.GetBytes(text)));

			Assert.True(conversion.Convert());

			var project = conversion.XMLData.Root.Elements("project").Single();
			// The unparsable cost leaves no value attribute at all, while the bad date leaves
			// startdate present but empty.
			Assert.Null(project.Attribute("value"));
			Assert.Equal("", (string)project.Attribute("startdate"));
			Assert.Equal(2, errors);
		}
	}
}
