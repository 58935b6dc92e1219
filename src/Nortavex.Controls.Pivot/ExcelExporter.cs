/*
 * Exports pivot data to Excel. ExcelExport writes the DataTable to a tab-separated temporary file
 * and imports it into sheet 2 of a new workbook, built from a template when one exists. It then
 * builds a pivot on sheet 1 from the column and row dimension captions and the measure captions,
 * adds a chart, names the sheets and shows Excel. On any failure, the workbook is closed without
 * saving and the user gets a balloon message. The finally block releases the sheet and workbook
 * handles and deletes the temporary file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Data;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Tools.OfficeIntegration;
using OblaTec.BW2Browser.Tools.OfficeIntegration.Excel;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser;
using Nortavex.Controls.Pivot.PivotGrid;
using Application = OblaTec.BW2Browser.Application;
using Control = OblaTec.BW2Browser.Forms.Control;

namespace Nortavex.Controls.Pivot
{
	public class ExcelExporter
	{
		readonly Application _application;
		readonly ControlContainer _container;
		readonly Control _control;
        private readonly ITranslationService translationService = ContainerFactory.GetItem<ITranslationService>();

		readonly Portal _portal;
		readonly string _titleBw2Notification;

		public ExcelExporter(Control control, Portal portal, Application application, ControlContainer container)
		{
			_control = control;
			_portal = portal;
			_application = application;
			_container = container;
			_titleBw2Notification = translationService.GetTranslationByKey("BW2Notification");
		}

		public void ExcelExport(List<MeasureSetting> measureSettings, List<DimensionSetting> dimensionSettings, DataTable dataTable)
		{
			// ValidateInstalledExcel returns true when Excel is missing, after already showing a
			// notice, so true means stop here.
			if (ValidateInstalledExcel()) {
				return;
			}
			// Dimensions are split by area and sorted by AreaIndex; this order becomes the pivot's
			// field order.
			var columns = dimensionSettings.Where(x => x.DimensionArea == DimensionArea.Column).OrderBy(x => x.AreaIndex).ToList();
			var rows = dimensionSettings.Where(x => x.DimensionArea == DimensionArea.Row).OrderBy(x => x.AreaIndex).ToList();

			var templateName = GetTemplateName();
			Workbook workbook = null;
			var tableSheet = (Workbook.Sheet)null;
			var olapSheet = (Workbook.Sheet)null;
			// A fresh GUID file name keeps concurrent exports from sharing a file; the file lives
			// under the portal's temp path.
			var path = Guid.NewGuid() + ".csv";
			try {
				ExcelExportDataToCsv(path, dataTable);

				workbook = templateName == string.Empty ? new Workbook(_container.ControlDataProvider.Portal) : new Workbook(_container.ControlDataProvider.Portal, templateName);
				tableSheet = workbook.GetSheet(2);
				olapSheet = workbook.GetSheet(1);
				ImportCsvData(tableSheet, workbook, path);
				AddPivot(measureSettings, olapSheet, workbook, tableSheet, columns, rows);
				AddChart(workbook, olapSheet);
				SetSheetNames(tableSheet, olapSheet);
				Formatting(dataTable, olapSheet, tableSheet);
				workbook.Application.Show();
			} catch (Exception exception) {
				// The finally block below still runs after this, so sheet and workbook handles are
				// released again and the temp file is removed.
				CloseExcelWithException(exception, false, workbook, ref tableSheet, ref olapSheet);
			} finally {
				CloseExcel(true, workbook, ref tableSheet, ref olapSheet);
				try {
					FileFunctions.DeleteFile(_portal.TempPath + path);
				} catch (Exception exc1) {
					// A failure to delete the temporary file is only logged, so it never hides the
					// export result.
					_portal.Trace.Log(exc1, this);
				}
			}
		}

		private void AddChart(Workbook workbook, Workbook.Sheet olapSheet)
		{
			var chart = workbook.Application.AddChart();
			chart.SetData(olapSheet, Chart.PlotBy.Rows);
			chart.InsertChart(translationService.GetTranslationByKey("BW2ExcelChartSheetName"));
		}


		private void AddPivot(List<MeasureSetting> measureSettings, Workbook.Sheet olapSheet, Workbook workbook,
				Workbook.Sheet tableSheet, List<DimensionSetting> columns, List<DimensionSetting> rows)
		{
			// The pivot is anchored at a "[{OLAP}]" marker cell if the sheet has one; otherwise it
			// goes to row 3, column 1.
			var sheetRange = olapSheet.Find("[{OLAP}]");
			Workbook.Sheet.Cell cell;
			if (sheetRange == null || sheetRange.Cell.IsEmpty()) {
				cell.RowIndex = 3;
				cell.ColumnIndex = 1;
			} else {
				cell = sheetRange.Cell;
			}

			workbook.CreatePivot(tableSheet, olapSheet, cell.RowIndex,
					cell.ColumnIndex, columns.Select(x => x.Caption).ToArray(), rows.Select(x => x.Caption).ToArray(),
							measureSettings.OrderBy(x => x.AreaIndex).Select(x => x.Caption).ToArray());
		}

		/// <summary>
		/// Sheet handles are released first. With release true the workbook handle is released and
		/// Excel stays open for the user; with false the workbook is closed without saving.
		/// </summary>
		private void CloseExcel(bool release, Workbook workbook, ref Workbook.Sheet tableSheet, ref Workbook.Sheet olapSheet)
		{
			if (tableSheet != null) {
				tableSheet.Release();
			}
			if (olapSheet != null) {
				olapSheet.Release();
			}
			if (workbook == null) {
				return;
			}
			if (release) {
				workbook.Release();
			} else {
				workbook.Close(false);
			}
		}

		private void CloseExcelWithException(Exception exception, bool release, Workbook workbook, ref Workbook.Sheet tableSheet, ref Workbook.Sheet olapSheet)
		{
			CloseExcel(release, workbook, ref tableSheet, ref olapSheet);
			var message = translationService.GetTranslationByKey("BW2ExcelExportFailed") + "\r\n" + exception.Message;
			_control.BalloonBox(message, _titleBw2Notification, "msgbox2");
		}

		/// <summary>
		/// Writes UTF-16 text: one header line of column captions, then one line per row. Values
		/// are converted with Convert.ToString and joined by tabs.
		/// </summary>
		private void ExcelExportDataToCsv(string fileName, DataTable dataTable)
		{
			if (!Directory.Exists(_portal.TempPath)) {
				Directory.CreateDirectory(_portal.TempPath);
			}
			using (var fileStream = new FileStream(_portal.TempPath + fileName, FileMode.Create)) {
				using (var streamWriter = new StreamWriter(fileStream, Encoding.Unicode)) {
					var columns = new List<DataColumn>();
					for (var i = 0; i < dataTable.Columns.Count; i++) {
						columns.Add(dataTable.Columns[i]);
					}
					streamWriter.WriteLine(string.Join("\t", columns.Select(x => x.Caption)));
					foreach (DataRow row in dataTable.Rows) {
						var innerDataRow = new List<object>();
						for (var j = 0; j < dataTable.Columns.Count; j++) {
							innerDataRow.Add(row[j]);
						}
						streamWriter.WriteLine(string.Join("\t", innerDataRow.Select(Convert.ToString)));
					}
					streamWriter.Close();
					fileStream.Close();
				}
			}
		}

		private void ExcelExportFormatColumns(Workbook.Sheet sheet, DataTable dataTable)
		{
			for (var i = 0; i < dataTable.Columns.Count; i++) {
			}
		}

		private void Formatting(DataTable dataTable, Workbook.Sheet olapSheet, Workbook.Sheet tableSheet)
		{
			olapSheet.AutoSize();
			ExcelExportFormatColumns(tableSheet, dataTable);
		}

		private string GetTemplateName()
		{
			// The template is looked for in the application's startup folder; an empty result
			// makes ExcelExport use the workbook constructor without a template.
			var templateName = _application.StartupPath + "\\GridOLAPPrintTemplate.xlt";
			if (!File.Exists(templateName)) {
				templateName = string.Empty;
			}
			return templateName;
		}

		private void ImportCsvData(Workbook.Sheet tableSheet, Workbook workbook, string fileName)
		{
			// Data is placed at a "[{TABLE}]" marker cell if present, otherwise at row 1, column
			// 1.
			var sheetRange = tableSheet.Find("[{TABLE}]");
			Workbook.Sheet.Cell cell;
			if (sheetRange == null || sheetRange.Cell.IsEmpty()) {
				cell.RowIndex = 1;
				cell.ColumnIndex = 1;
			} else {
				cell = sheetRange.Cell;
			}
			workbook.ImportCSVData(tableSheet, fileName, cell.RowIndex,
					cell.ColumnIndex, null);
		}

		private void SetSheetNames(Workbook.Sheet tableSheet, Workbook.Sheet olapSheet)
		{
			tableSheet.Name = translationService.GetTranslationByKey("BW2ExcelTableSheetName");
			olapSheet.Name = translationService.GetTranslationByKey("BW2ExcelPivotSheetName");
		}

		private bool ValidateInstalledExcel()
		{
			if (!OblaTec.BW2Browser.Tools.OfficeIntegration.Excel.Application.ExcelInstalled) {
				_control.BalloonBox(Utilities.GetApplicationNotInstalledCaption(_portal, "Excel"), _titleBw2Notification, "msgbox2");
				return true;
			}
			return false;
		}
	}
}
