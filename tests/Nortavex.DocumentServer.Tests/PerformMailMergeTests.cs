/*
 * Writes Word and RTF templates and CSV data into a temporary folder and runs PerformMailMerge on
 * them, then reads the template back to check the merged text. The tests cover simple and complex
 * fields, quoted CSV values, a prefix match on long field names, RTF output and a missing data
 * file.
 */
using System.IO;
using System.Linq;
using System.Text;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using Xunit;

namespace Nortavex.DocumentServer.Tests
{
	public class PerformMailMergeTests
	{
		private const string LongField = "Customer_Postal_Address_Of_The_Main_Site"; // 40 characters

		[Fact]
		public void Docx_template_is_overwritten_with_one_copy_per_csv_record()
		{
			using (var files = new TestFiles())
			{
				var template = files.PathOf("letter.docx");
				// One simple field and one complex field whose code quotes the name, carries a
				// format switch and has extra spaces.
				WriteDocx(template,
					new Paragraph(new Run(new Text("Dear ") { Space = SpaceProcessingModeValues.Preserve }), new SimpleField(new Run(new Text("«Name»"))) { Instruction = " MERGEFIELD Name " }),
					new Paragraph(ComplexField(" MERGEFIELD  \"City\" \\* MERGEFORMAT ")));
				// The first line starts with "#", values are split on semicolons, and the quoted
				// value keeps its semicolon.
				File.WriteAllText(files.PathOf("data.csv"), "# exported\nName;City\nAnna;Bern\n\"Meier; Hans\";\"Zürich\"\n", Encoding.UTF8);

				// The data path names another folder, yet the data.csv beside the template is
				// merged.
				DocumentServer.PerformMailMerge(template, Path.Combine(Path.GetTempPath(), "elsewhere", "data.csv"));

				// The template is overwritten; each record gives its paragraphs with quotes
				// removed, and an empty paragraph lies between the two copies.
				Assert.Equal(new[] { "Dear Anna", "Bern", "", "Dear Meier; Hans", "Zürich" }, ParagraphTexts(template));
			}
		}

		[Fact]
		public void Long_merge_field_name_takes_the_column_that_starts_with_it()
		{
			using (var files = new TestFiles())
			{
				var template = files.PathOf("letter.docx");
				WriteDocx(template, new Paragraph(ComplexField(" MERGEFIELD " + LongField + " ")));
				// The column name is the field name plus a suffix, so the field can only match it
				// as a prefix.
				File.WriteAllText(files.PathOf("data.csv"), LongField + "_Line1;Other\nMain Street 1;x\n");

				DocumentServer.PerformMailMerge(template, "data.csv");

				Assert.Equal(new[] { "Main Street 1" }, ParagraphTexts(template));
			}
		}

		[Fact]
		public void Rtf_template_is_merged_as_rtf()
		{
			using (var files = new TestFiles())
			{
				var template = files.PathOf("letter.rtf");
				// The field result is bold and shows the name in guillemets written as RTF hex
				// escapes.
				File.WriteAllText(template, "{\\rtf1\\ansi\\deff0{\\fonttbl{\\f0 Arial;}}\\pard Hello {\\field{\\*\\fldinst{ MERGEFIELD Name }}{\\fldrslt{\\b \\'abName\\'bb}}}!\\par}");
				File.WriteAllText(files.PathOf("data.csv"), "Name\nAnna\nBruno\n");

				DocumentServer.PerformMailMerge(template, "data.csv");

				var merged = File.ReadAllText(template);
				Assert.StartsWith("{\\rtf1", merged);
				// Each field becomes its bold value in nested groups, copies are joined by \page,
				// and line breaks are stripped before comparing.
				Assert.Contains("\\pard Hello {{\\b Anna}}!\\par\\page \\pard Hello {{\\b Bruno}}!", merged.Replace("\r", "").Replace("\n", ""));
			}
		}

		[Fact]
		public void Missing_data_source_file_is_reported()
		{
			using (var files = new TestFiles())
			{
				var template = files.PathOf("letter.docx");
				WriteDocx(template, new Paragraph(new Run(new Text("x"))));

				var error = Assert.Throws<FileNotFoundException>(() => DocumentServer.PerformMailMerge(template, "absent.csv"));
				// The message must name the absent file as it would lie in the template's folder.
				Assert.Contains(files.PathOf("absent.csv"), error.Message);
			}
		}

		/// <summary>
		/// Builds a complex field as begin, code, separate, bold placeholder result and end runs.
		/// </summary>
		private static Run[] ComplexField(string code)
		{
			return new[]
			{
				new Run(new FieldChar { FieldCharType = FieldCharValues.Begin }),
				new Run(new FieldCode(code) { Space = SpaceProcessingModeValues.Preserve }),
				new Run(new FieldChar { FieldCharType = FieldCharValues.Separate }),
				new Run(new RunProperties(new Bold()), new Text("«result»")),
				new Run(new FieldChar { FieldCharType = FieldCharValues.End })
			};
		}

		private static void WriteDocx(string path, params Paragraph[] paragraphs)
		{
			using (var document = WordprocessingDocument.Create(path, WordprocessingDocumentType.Document))
			{
				var main = document.AddMainDocumentPart();
				main.Document = new Document(new Body(paragraphs));
			}
		}

		private static string[] ParagraphTexts(string path)
		{
			// Joins the Text elements of each body paragraph; field codes are not Text elements,
			// so they add nothing.
			using (var document = WordprocessingDocument.Open(path, false))
				return document.MainDocumentPart.Document.Body.Elements<Paragraph>().Select(p => string.Concat(p.Descendants<Text>().Select(t => t.Text))).ToArray();
		}
	}
}
