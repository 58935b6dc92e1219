// Stand-in for DevExpress (no registry serves it): a Word (OpenXml) document read, merged and
// written with DocumentFormat.OpenXml.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;

namespace DevExpress.XtraRichEdit.Internal
{
	internal class OpenXmlContent : WordContent
	{
		private readonly byte[] package;

		public OpenXmlContent(byte[] package)
		{
			this.package = package;
			using (var stream = new MemoryStream(package, false))
			using (var document = WordprocessingDocument.Open(stream, false))
			{
				var text = new StringBuilder();
				var fields = new List<FieldSpan>();
				var open = new Stack<FieldSpan>();
				Visit(document.MainDocumentPart.Document.Body, text, fields, open);
				Text = text.ToString();
				Fields = fields.Where(f => f.CodeLength >= 0).ToList();
			}
		}

		public override DocumentFormat Format => DocumentFormat.OpenXml;

		public static OpenXmlContent CreateEmpty()
		{
			using (var stream = new MemoryStream())
			{
				using (var document = WordprocessingDocument.Create(stream, WordprocessingDocumentType.Document))
				{
					var main = document.AddMainDocumentPart();
					main.Document = new global::DocumentFormat.OpenXml.Wordprocessing.Document(new Body(new Paragraph()));
				}
				return new OpenXmlContent(stream.ToArray());
			}
		}

		public override void Save(Stream stream)
		{
			stream.Write(package, 0, package.Length);
		}

		public override WordContent MailMerge(DataTable table, bool copyTemplateStyles)
		{
			using (var stream = new MemoryStream())
			{
				stream.Write(package, 0, package.Length);
				using (var document = WordprocessingDocument.Open(stream, true))
				{
					var main = document.MainDocumentPart;
					var body = main.Document.Body;
					var sectionProperties = body.Elements<SectionProperties>().LastOrDefault();
					var template = body.ChildElements.Where(c => c != sectionProperties).Select(c => c.CloneNode(true)).ToList();
					body.RemoveAllChildren();

					for (int row = 0; row < table.Rows.Count; row++)
					{
						if (row > 0)
							body.Append(new Paragraph(new Run(new Break { Type = BreakValues.Page })));
						foreach (var element in template)
						{
							var copy = element.CloneNode(true);
							ReplaceFields(copy, table.Rows[row]);
							body.Append(copy);
						}
					}
					if (sectionProperties != null)
						body.Append(sectionProperties.CloneNode(true));

					if (!copyTemplateStyles && main.StyleDefinitionsPart != null)
						main.DeletePart(main.StyleDefinitionsPart);
					main.Document.Save();
				}
				return new OpenXmlContent(stream.ToArray());
			}
		}

		private static void Visit(OpenXmlElement element, StringBuilder text, List<FieldSpan> fields, Stack<FieldSpan> open)
		{
			foreach (var child in element.ChildElements)
			{
				switch (child)
				{
					case Text t:
						text.Append(t.Text);
						break;
					case FieldCode code:
						text.Append(code.Text);
						break;
					case TabChar _:
						text.Append('\t');
						break;
					case Break _:
						text.Append('\n');
						break;
					case FieldChar fieldChar:
						var type = fieldChar.FieldCharType?.Value;
						if (type == FieldCharValues.Begin)
						{
							var span = new FieldSpan { CodeStart = text.Length };
							fields.Add(span);
							open.Push(span);
						}
						else if (open.Count > 0 && type == FieldCharValues.Separate)
						{
							var span = open.Peek();
							if (span.CodeLength < 0)
								span.CodeLength = text.Length - span.CodeStart;
						}
						else if (open.Count > 0 && type == FieldCharValues.End)
						{
							var span = open.Pop();
							if (span.CodeLength < 0)
								span.CodeLength = text.Length - span.CodeStart;
						}
						break;
					case SimpleField simple:
						var simpleSpan = new FieldSpan { CodeStart = text.Length };
						fields.Add(simpleSpan);
						text.Append(simple.Instruction?.Value ?? string.Empty);
						simpleSpan.CodeLength = text.Length - simpleSpan.CodeStart;
						Visit(simple, text, fields, open);
						break;
					case Paragraph paragraph:
						Visit(paragraph, text, fields, open);
						text.Append("\r\n");
						break;
					default:
						Visit(child, text, fields, open);
						break;
				}
			}
		}

		private static void ReplaceFields(OpenXmlElement root, DataRow row)
		{
			foreach (var simple in root.Descendants<SimpleField>().ToList())
			{
				string name = MergeFieldName.Parse(simple.Instruction?.Value);
				if (name == null || !row.Table.Columns.Contains(name))
					continue;
				var format = simple.Descendants<RunProperties>().FirstOrDefault();
				simple.InsertBeforeSelf(ValueRun(format, ValueText(row[name])));
				simple.Remove();
			}

			var paragraphs = root is Paragraph p ? new List<Paragraph> { p } : root.Descendants<Paragraph>().ToList();
			foreach (var paragraph in paragraphs)
			{
				var runs = paragraph.Elements<Run>().ToList();
				for (int i = 0; i < runs.Count; i++)
				{
					if (FieldCharType(runs[i]) != FieldCharValues.Begin)
						continue;
					// The matching end in the same paragraph; nested fields stay inside.
					int depth = 0, end = -1, separate = -1;
					var code = new StringBuilder();
					for (int j = i; j < runs.Count && end < 0; j++)
					{
						var type = FieldCharType(runs[j]);
						if (type == FieldCharValues.Begin)
							depth++;
						else if (type == FieldCharValues.End && --depth == 0)
							end = j;
						else if (type == FieldCharValues.Separate && depth == 1 && separate < 0)
							separate = j;
						if (depth == 1 && separate < 0)
							foreach (var instr in runs[j].Elements<FieldCode>())
								code.Append(instr.Text);
					}
					if (end < 0)
						break;
					string name = MergeFieldName.Parse(code.ToString());
					if (name == null || !row.Table.Columns.Contains(name))
					{
						i = end;
						continue;
					}
					var formatRun = separate >= 0 && separate + 1 < end ? runs[separate + 1] : runs[i];
					var valueRun = ValueRun(formatRun.RunProperties, ValueText(row[name]));
					runs[i].InsertBeforeSelf(valueRun);
					for (int j = i; j <= end; j++)
						runs[j].Remove();
					i = end;
				}
			}
		}

		private static FieldCharValues? FieldCharType(Run run)
		{
			return run.Elements<FieldChar>().FirstOrDefault()?.FieldCharType?.Value;
		}

		private static Run ValueRun(RunProperties format, string value)
		{
			var run = new Run();
			if (format != null)
				run.Append(format.CloneNode(true));
			var lines = value.Replace("\r\n", "\n").Split('\n');
			for (int i = 0; i < lines.Length; i++)
			{
				if (i > 0)
					run.Append(new Break());
				run.Append(new Text(lines[i]) { Space = SpaceProcessingModeValues.Preserve });
			}
			return run;
		}
	}
}
