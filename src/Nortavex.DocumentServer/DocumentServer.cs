/*
 * Mail-merges a template and builds PDFs from images. PerformMailMerge loads the template and
 * reads a semicolon-separated CSV from the template's folder into a DataTable of strings. It then
 * aligns long column names with the document's merge fields, runs the merge and writes the result
 * over the template file. ExportImagesToPdf draws each frame of each image file onto its own A4
 * page of a new PDF.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Odbc;
using System.Drawing;
using System.IO;
using System.Linq;
using DevExpress.Drawing;
using DevExpress.Office.DigitalSignatures;
using DevExpress.Pdf;
using DevExpress.Snap;
using DevExpress.Snap.Core.Options;
using DevExpress.XtraRichEdit;
using DevExpress.XtraRichEdit.Model;
using DevExpress.XtraRichEdit.Services;

namespace Nortavex.DocumentServer
{
	public class DocumentServer
	{
		public static void PerformMailMerge(string filePath, string dataSourceFileName)
		{
			if (!File.Exists(filePath))
				throw new FileNotFoundException($"Document with path '{filePath}' does not exists");

			// Only the file name of dataSourceFileName is kept: C:\docs\letter.docx with
			// sub\data.csv resolves to C:\docs\data.csv.
			string dataSourcePath = Path.Combine(Path.GetDirectoryName(filePath), Path.GetFileName(dataSourceFileName));

			if (!File.Exists(dataSourcePath))
				throw new FileNotFoundException($"Data source file with path '{dataSourcePath}' does not exists");

			try
			{
				// Any extension except .rtf or .doc, compared case-insensitively, is treated as
				// OpenXml, and the same format is used to save.
				DocumentFormat documentFormat = DocumentFormat.OpenXml;

				if (Path.GetExtension(filePath).Equals(".rtf", StringComparison.InvariantCultureIgnoreCase))
				{
					documentFormat = DocumentFormat.Rtf;
				}
				else if (Path.GetExtension(filePath).Equals(".doc", StringComparison.InvariantCultureIgnoreCase))
				{
					documentFormat = DocumentFormat.Doc;
				}

				using (var templateDocumentServer = new SnapDocumentServer())
				{
					using (var stream = new FileStream(filePath, FileMode.Open))
					{
						stream.Seek(0, SeekOrigin.Begin);
						templateDocumentServer.LoadDocument(stream, documentFormat);
					}

					var dataSourceTable = CreateMailMergeDataSource(dataSourcePath);
					// Mapping failures are swallowed, so the merge still runs with the CSV column
					// names unchanged.
					try
					{
						MapLongMailMergeFieldNames(templateDocumentServer.Document, dataSourceTable);
					}
					catch { }
					// DataSourceName below uses the same TableName, which is how the merge binds
					// to this table.
					templateDocumentServer.Document.DataSources.Add(dataSourceTable.TableName, dataSourceTable);


					SnapMailMergeExportOptions exportOptions = templateDocumentServer.CreateSnapMailMergeExportOptions();
					exportOptions.CopyTemplateStyles = true;
					exportOptions.DataSourceName = dataSourceTable.TableName;

					using (var mergeResultServer = new SnapDocumentServer())
					{
						templateDocumentServer.SnapMailMerge(exportOptions, mergeResultServer.Document);

						mergeResultServer.SaveDocument(filePath, documentFormat);
					}
				}
			}
			catch (Exception ex)
			{
				// Any failure is rethrown as a plain Exception carrying only the prefixed message
				// text.
				throw new Exception("Failed to perform mail merge operation: " + ex.Message);
			}
		}

		private static DataTable CreateMailMergeDataSource(string filePath)
		{
			DataTable result = new DataTable("table");
			try
			{
				// Expects a header row and uses a semicolon delimiter, a double quote as the quote
				// and escape character, # for comment lines and no trimming of values.
				using (LumenWorks.Framework.IO.Csv.CsvReader csvReader =
					  new LumenWorks.Framework.IO.Csv.CsvReader(new StreamReader(filePath), true, ';', '"', '"', '#', LumenWorks.Framework.IO.Csv.ValueTrimmingOptions.None))
				{
					// Get field headers and create a datatable
					string[] colHeaders = csvReader.GetFieldHeaders();

					foreach (string colHeader in colHeaders)
					{
						DataColumn col =
							  new DataColumn(colHeader, typeof(string));
						result.Columns.Add(col);
					}
					// Read the CSV file row by row
					while (csvReader.ReadNextRecord())
					{
						// Create a new data row
						if (csvReader.FieldCount == result.Columns.Count)
						{
							// Records whose field count differs from the header count are skipped
							// without error.
							DataRow dr = result.NewRow();
							for (int i = 0; i < csvReader.FieldCount; i++)
							{
								dr[i] = csvReader[i];
							}
							// Add the data row to the datatable
							result.Rows.Add(dr);
						}
					}
				}
			}
			catch (Exception ex)
			{
				throw new Exception("Failed to create datasource for mail merge operation: " + ex.Message);
			}

			return result;
		}

		private static void MapLongMailMergeFieldNames(DevExpress.XtraRichEdit.API.Native.Document document, DataTable dataSource)
		{
			foreach (var field in document.Fields)
			{
				var fieldText = document.GetText(field.CodeRange);
				if (!string.IsNullOrEmpty(fieldText))
				{
					// Skips the 10 characters of MERGEFIELD, then any spaces and quotes, and takes
					// the name up to the next space or quote.
					var mergeFieldPosition = fieldText.IndexOf("MERGEFIELD");
					if (mergeFieldPosition >= 0)
					{
						mergeFieldPosition += 10;
						while (mergeFieldPosition < fieldText.Length && (fieldText[mergeFieldPosition] == ' ' || fieldText[mergeFieldPosition] == '"'))
						{
							mergeFieldPosition++;
						}
						var mergeFieldEnd = mergeFieldPosition + 1;
						while (mergeFieldEnd < fieldText.Length && (fieldText[mergeFieldEnd] != ' ' && fieldText[mergeFieldEnd] != '"'))
						{
							mergeFieldEnd++;
						}
						// A name that runs to the end of the code text is not mapped.
						if (mergeFieldEnd < fieldText.Length)
						{
							var mergeField = fieldText.Substring(mergeFieldPosition, mergeFieldEnd - mergeFieldPosition);
							// Only names longer than 38 characters that are not already columns
							// are mapped. The first column whose name starts with the field name
							// is renamed to it, so a 40-character field name claims a longer
							// header that begins with those 40 characters.
							if (!dataSource.Columns.Contains(mergeField) && mergeField.Length > 38)
							{
								foreach (DataColumn column in dataSource.Columns)
								{
									if (column.ColumnName.StartsWith(mergeField))
									{
										column.ColumnName = mergeField;
										break;
									}
								}
							}
						}
					}
				}
			}
		}

		public static void ExportImagesToPdf(string pdfFileName, IEnumerable<string> imageFiles)
		{
			using (var server = new PdfDocumentProcessor())
			{
				server.CreateEmptyDocument();

				foreach (var imageFile in imageFiles)
				{
					var allPages = ImageConversions.GetAllPages(imageFile);

					foreach (var imagePage in allPages)
					{
						var newPage = server.AddNewPage(PdfPaperSize.A4);

						using (var graphics = server.CreateGraphics())
						{
							// The frame is stretched to the full A4 size, ignoring its aspect
							// ratio.
							graphics.DrawImage(imagePage, new RectangleF(0, 0, (int)PdfPaperSize.A4.Width, (int)PdfPaperSize.A4.Height));
							graphics.AddToPageForeground(newPage, 72, 72);
						}
						imagePage.Dispose();
					}
					allPages.Clear();
				}

				server.SaveDocument(pdfFileName);
			}
		}
	}
}
