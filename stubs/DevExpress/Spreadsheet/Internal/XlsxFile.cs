// Stand-in for DevExpress (no registry serves it): reads and writes the cells of XLSX workbooks
// through DocumentFormat.OpenXml (values, formulas with their stored results, hidden sheets; dates
// are read as dates where the cell's number format is a date format).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using X = DocumentFormat.OpenXml.Spreadsheet;
using P = DocumentFormat.OpenXml.Packaging;

namespace DevExpress.Spreadsheet.Internal
{
	internal static class XlsxFile
	{
		private static readonly HashSet<uint> DateFormats = new HashSet<uint> { 14, 15, 16, 17, 18, 19, 20, 21, 22, 45, 46, 47 };

		public static void Read(Workbook workbook, byte[] content)
		{
			using (var stream = new MemoryStream(content, false))
			using (var document = P.SpreadsheetDocument.Open(stream, false))
			{
				var part = document.WorkbookPart;
				var shared = part.SharedStringTablePart?.SharedStringTable.Elements<X.SharedStringItem>().Select(i => i.InnerText).ToList() ?? new List<string>();
				var dateStyles = DateStyles(part.WorkbookStylesPart?.Stylesheet);
				foreach (var sheet in part.Workbook.Sheets.Elements<X.Sheet>())
				{
					// Only cell values, formulas and sheet visibility are taken from the file.
					// Styles, merged cells, column widths and the like are dropped, whereas the
					// DevExpress workbook keeps them.
					var target = workbook.Worksheets.Add(sheet.Name?.Value);
					if (sheet.State != null && sheet.State.Value != X.SheetStateValues.Visible)
						target.Visible = false;
					var sheetPart = (P.WorksheetPart)part.GetPartById(sheet.Id.Value);
					foreach (var cell in sheetPart.Worksheet.Descendants<X.Cell>())
					{
						if (cell.CellReference == null)
							continue;
						Position(cell.CellReference.Value, out int row, out int column);
						string text = cell.CellValue?.Text;
						CellValue value;
						var type = cell.DataType?.Value;
						if (type == X.CellValues.SharedString && int.TryParse(text, out int index) && index < shared.Count)
							value = CellValue.FromObject(shared[index]);
						else if (type == X.CellValues.InlineString)
							value = CellValue.FromObject(cell.InlineString?.InnerText);
						else if (type == X.CellValues.Boolean)
							value = CellValue.FromObject(text == "1");
						else if (type == X.CellValues.String || type == X.CellValues.Error)
							value = CellValue.FromObject(text);
						else if (double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out double number))
							value = cell.StyleIndex != null && dateStyles.Contains(cell.StyleIndex.Value) ? CellValue.FromObject(DateTime.FromOADate(number)) : CellValue.FromObject(number);
						else
							value = CellValue.Empty;
						string formula = cell.CellFormula?.Text;
						target.Cells[((long)row << 20) | (uint)column] = new CellData { Value = value, Formula = string.IsNullOrEmpty(formula) ? string.Empty : "=" + formula };
					}
				}
			}
		}

		private static HashSet<uint> DateStyles(X.Stylesheet styles)
		{
			var result = new HashSet<uint>();
			if (styles?.CellFormats == null)
				return result;
			var custom = styles.NumberingFormats?.Elements<X.NumberingFormat>()
				.Where(f => Regex.IsMatch(Regex.Replace(f.FormatCode?.Value ?? string.Empty, "\"[^\"]*\"|\\[[^\\]]*\\]", string.Empty), "[dmyhs]", RegexOptions.IgnoreCase))
				.Select(f => f.NumberFormatId.Value).ToList() ?? new List<uint>();
			uint i = 0;
			foreach (var format in styles.CellFormats.Elements<X.CellFormat>())
			{
				uint id = format.NumberFormatId?.Value ?? 0;
				if (DateFormats.Contains(id) || custom.Contains(id))
					result.Add(i);
				i++;
			}
			return result;
		}

		/// <summary>"B3" is row 2, column 1.</summary>
		private static void Position(string reference, out int row, out int column)
		{
			var m = Regex.Match(reference, "^([A-Z]+)([0-9]+)$", RegexOptions.IgnoreCase);
			column = m.Groups[1].Value.ToUpperInvariant().Aggregate(0, (n, c) => n * 26 + (c - 'A' + 1)) - 1;
			row = int.Parse(m.Groups[2].Value, CultureInfo.InvariantCulture) - 1;
		}

		private static string Reference(int row, int column)
		{
			string letters = string.Empty;
			for (int n = column + 1; n > 0; n = (n - 1) / 26)
				letters = (char)('A' + (n - 1) % 26) + letters;
			return letters + (row + 1).ToString(CultureInfo.InvariantCulture);
		}

		public static byte[] Write(Workbook workbook)
		{
			using (var stream = new MemoryStream())
			{
				using (var document = P.SpreadsheetDocument.Create(stream, global::DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook))
				{
					var part = document.AddWorkbookPart();
					part.Workbook = new X.Workbook();
					var styles = part.AddNewPart<P.WorkbookStylesPart>();
					// Style 1 shows dates (number format 14).
					styles.Stylesheet = new X.Stylesheet(
						new X.Fonts(new X.Font()) { Count = 1 },
						new X.Fills(new X.Fill(new X.PatternFill { PatternType = X.PatternValues.None }), new X.Fill(new X.PatternFill { PatternType = X.PatternValues.Gray125 })) { Count = 2 },
						new X.Borders(new X.Border()) { Count = 1 },
						new X.CellFormats(new X.CellFormat(), new X.CellFormat { NumberFormatId = 14, ApplyNumberFormat = true }) { Count = 2 });
					var sheets = part.Workbook.AppendChild(new X.Sheets());
					uint id = 1;
					foreach (var sheet in workbook.Worksheets)
					{
						var sheetPart = part.AddNewPart<P.WorksheetPart>();
						var data = new X.SheetData();
						foreach (var row in sheet.UsedCells.GroupBy(c => c.Item1))
						{
							var xmlRow = new X.Row { RowIndex = (uint)row.Key + 1 };
							foreach (var cell in row)
								xmlRow.Append(Cell(cell.Item1, cell.Item2, cell.Item3));
							data.Append(xmlRow);
						}
						// The sheet's PrintOptions.FitToPage is not written here, unlike the
						// DevExpress workbook, which saves its print settings with the sheet.
						sheetPart.Worksheet = new X.Worksheet(data);
						sheets.Append(new X.Sheet
						{
							Id = part.GetIdOfPart(sheetPart),
							SheetId = id++,
							Name = sheet.Name,
							State = sheet.Visible ? null : new global::DocumentFormat.OpenXml.EnumValue<X.SheetStateValues>(X.SheetStateValues.Hidden)
						});
					}
				}
				return stream.ToArray();
			}
		}

		private static X.Cell Cell(int row, int column, CellData data)
		{
			var cell = new X.Cell { CellReference = Reference(row, column) };
			var value = data.Value;
			if (!string.IsNullOrEmpty(data.Formula))
				cell.CellFormula = new X.CellFormula(data.Formula.TrimStart('='));
			if (value.IsNumeric)
				cell.CellValue = new X.CellValue(value.NumericValue.ToString("R", CultureInfo.InvariantCulture));
			else if (value.IsDateTime)
			{
				cell.CellValue = new X.CellValue(value.NumericValue.ToString("R", CultureInfo.InvariantCulture));
				cell.StyleIndex = 1;
			}
			else if (value.IsBoolean)
			{
				cell.DataType = X.CellValues.Boolean;
				cell.CellValue = new X.CellValue(value.BooleanValue ? "1" : "0");
			}
			else if (value.IsText && cell.CellFormula != null)
			{
				cell.DataType = X.CellValues.String;
				cell.CellValue = new X.CellValue(value.TextValue);
			}
			else if (value.IsText)
			{
				cell.DataType = X.CellValues.InlineString;
				cell.InlineString = new X.InlineString(new X.Text(value.TextValue) { Space = global::DocumentFormat.OpenXml.SpaceProcessingModeValues.Preserve });
			}
			return cell;
		}
	}
}
