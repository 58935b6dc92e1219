// Stand-in for DevExpress (no registry serves it): the spreadsheet control, a WinForms DataGridView
// showing the first visible worksheet of its workbook (cells with drop-down editors get combo box
// cells); edits go into the workbook and raise CellValueChanged. Print preview prints the visible
// worksheets' used cells as a table.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Spreadsheet;

namespace DevExpress.XtraSpreadsheet
{
	/// <summary>What changed a cell: the program (API) or the user in the cell editor (Edit).</summary>
	public enum CellValueChangedAction
	{
		API,
		Edit,
		/// <summary>Not raised by this stand-in: its cell editor reports only committed values.</summary>
		EnterInplaceEditor
	}

	public enum CellEditorEnterValueMode { Default, Cancel }

	public class SpreadsheetCellEventArgs : EventArgs
	{
		internal SpreadsheetCellEventArgs(CellValueChangedAction action, Worksheet worksheet, int row, int column, CellValue value, string formula, CellValue oldValue, string oldFormula)
		{
			Action = action;
			Worksheet = worksheet;
			RowIndex = row;
			ColumnIndex = column;
			Value = value;
			Formula = formula;
			OldValue = oldValue;
			OldFormula = oldFormula;
		}

		public CellValueChangedAction Action { get; }
		public Worksheet Worksheet { get; }
		public string SheetName => Worksheet.Name;
		public int RowIndex { get; }
		public int ColumnIndex { get; }
		public CellValue Value { get; }
		public string Formula { get; }
		public CellValue OldValue { get; }
		public string OldFormula { get; }
	}

	public delegate void CellEventHandler(object sender, SpreadsheetCellEventArgs e);

	public class SpreadsheetViewOptions
	{
		private readonly SpreadsheetControl control;

		internal SpreadsheetViewOptions(SpreadsheetControl control)
		{
			this.control = control;
		}

		public bool ShowColumnHeaders { get => control.ColumnHeadersVisible; set => control.ColumnHeadersVisible = value; }
		public bool ShowRowHeaders { get => control.RowHeadersVisible; set => control.RowHeadersVisible = value; }
	}

	public class SpreadsheetControlOptions
	{
		internal SpreadsheetControlOptions(SpreadsheetControl control)
		{
			View = new SpreadsheetViewOptions(control);
		}

		public SpreadsheetViewOptions View { get; }
	}

	/// <summary>
	/// DevExpress's SpreadsheetControl is not a WinForms DataGridView, so the grid members this
	/// stub inherits (Rows, Columns, CurrentCell, EndEdit and the like) have no counterpart on the
	/// DevExpress control.
	/// </summary>
	public class SpreadsheetControl : DataGridView
	{
		private readonly Workbook workbook = new Workbook();
		private bool showing, editing;

		public SpreadsheetControl()
		{
			Options = new SpreadsheetControlOptions(this);
			AllowUserToAddRows = false;
			AllowUserToDeleteRows = false;
			workbook.Changed += OnWorkbookChanged;
			ShowSheet();
		}

		public IWorkbook Document => workbook;

		public SpreadsheetControlOptions Options { get; }

		/// <summary>Whether a cell changed since this was last set to false.</summary>
		public bool Modified { get; set; }

		public event CellEventHandler CellValueChanged;

		/// <summary>Raised when a protected cell is to be edited; this stand-in protects no cells.</summary>
		public event HandledEventHandler ProtectionWarning;

		private Worksheet Sheet => workbook.Worksheets.FirstOrDefault(s => s.Visible) ?? workbook.Worksheets[0];

		public void LoadDocument(byte[] content)
		{
			workbook.LoadDocument(content);
			Modified = false;
		}

		public byte[] SaveDocument(Spreadsheet.DocumentFormat format) => workbook.SaveDocument(format);

		public void CreateNewDocument()
		{
			workbook.CreateNewDocument();
			Modified = false;
		}

		/// <summary>Commits (or, with Cancel, drops) the value being edited.</summary>
		public void CloseCellEditor(CellEditorEnterValueMode mode)
		{
			if (!IsCurrentCellInEditMode)
				return;
			if (mode == CellEditorEnterValueMode.Cancel)
				CancelEdit();
			EndEdit();
		}

		private void OnWorkbookChanged(CellChange change)
		{
			if (change == null)
			{
				ShowSheet();
				return;
			}
			Modified = true;
			var data = change.Sheet[change.Row, change.Column];
			if (change.Sheet == Sheet && !editing)
				ShowCell(change.Row, change.Column);
			CellValueChanged?.Invoke(this, new SpreadsheetCellEventArgs(editing ? CellValueChangedAction.Edit : CellValueChangedAction.API,
				change.Sheet, change.Row, change.Column, data.Value, data.Formula, change.Old.Value, change.Old.Formula));
		}

		/// <summary>Shows the used cells of the sheet and a margin of empty ones.</summary>
		private void ShowSheet()
		{
			showing = true;
			try
			{
				var sheet = Sheet;
				Rows.Clear();
				Columns.Clear();
				int columns = Math.Max(sheet.UsedColumns + 5, 10), rows = Math.Max(sheet.UsedRows + 20, 30);
				for (int c = 0; c < columns; c++)
					Columns.Add(new DataGridViewTextBoxColumn { HeaderText = ColumnName(c), SortMode = DataGridViewColumnSortMode.NotSortable });
				Rows.Add(rows);
				for (int r = 0; r < rows; r++)
					Rows[r].HeaderCell.Value = (r + 1).ToString(CultureInfo.InvariantCulture);
				foreach (var cell in sheet.UsedCells)
					ShowCell(cell.Item1, cell.Item2);
				foreach (var editor in sheet.CustomCellInplaceEditors)
					ShowCell(editor.Range.RowIndex, editor.Range.ColumnIndex);
			}
			finally
			{
				showing = false;
			}
		}

		private static string ColumnName(int column)
		{
			string name = string.Empty;
			for (int n = column + 1; n > 0; n = (n - 1) / 26)
				name = (char)('A' + (n - 1) % 26) + name;
			return name;
		}

		private void ShowCell(int row, int column)
		{
			if (row >= Rows.Count || column >= Columns.Count)
				return;
			var sheet = Sheet;
			string text = sheet[row, column].Value.ToString();
			var editor = sheet.CustomCellInplaceEditors.At(row, column);
			if (editor != null && !(Rows[row].Cells[column] is DataGridViewComboBoxCell))
			{
				var combo = new DataGridViewComboBoxCell();
				combo.Items.AddRange(editor.Values.List.Select(v => (object)v.ToString()).ToArray());
				if (text.Length > 0 && !combo.Items.Contains(text))
					combo.Items.Add(text);
				Rows[row].Cells[column] = combo;
			}
			bool wasShowing = showing;
			showing = true;
			try
			{
				Rows[row].Cells[column].Value = text;
			}
			finally
			{
				showing = wasShowing;
			}
		}

		/// <summary>A committed edit: numbers, booleans and dates are read as such, "=..." as a formula.</summary>
		protected override void OnCellValueChanged(DataGridViewCellEventArgs e)
		{
			base.OnCellValueChanged(e);
			if (showing || e.RowIndex < 0 || e.ColumnIndex < 0)
				return;
			string text = Convert.ToString(Rows[e.RowIndex].Cells[e.ColumnIndex].Value, CultureInfo.CurrentCulture) ?? string.Empty;
			var cell = Sheet[e.RowIndex, e.ColumnIndex];
			editing = true;
			try
			{
				if (text.StartsWith("=", StringComparison.Ordinal))
					cell.Formula = text;
				else if (double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, out double number))
					cell.SetValue(number);
				else if (bool.TryParse(text, out bool flag))
					cell.SetValue(flag);
				else if (DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, out DateTime date))
					cell.SetValue(date);
				else
					cell.SetValue(text);
			}
			finally
			{
				editing = false;
			}
		}

		/// <summary>Shows the print preview of the visible worksheets (their used cells as a table).</summary>
		public void ShowPrintPreview()
		{
			// The workbook's cell formatting and page setup play no part in this stub: each used
			// cell is drawn as its value's text, in the control's font, inside a gray box. The
			// DevExpress print preview lays pages out from the workbook's formatting and page
			// settings.
			var sheets = workbook.Worksheets.Where(s => s.Visible).ToList();
			int sheetIndex = 0, nextRow = 0;
			using (var document = new PrintDocument())
			using (var preview = new PrintPreviewDialog { Document = document })
			{
				document.BeginPrint += (s, e) => { sheetIndex = 0; nextRow = 0; };
				document.PrintPage += (s, e) =>
				{
					var font = Font;
					var sheet = sheets.Count > sheetIndex ? sheets[sheetIndex] : null;
					if (sheet == null)
						return;
					int columns = Math.Max(1, sheet.UsedColumns);
					float width = e.MarginBounds.Width / (float)columns, height = font.GetHeight(e.Graphics) + 4, y = e.MarginBounds.Top;
					while (nextRow < sheet.UsedRows && y + height <= e.MarginBounds.Bottom)
					{
						for (int c = 0; c < columns; c++)
						{
							var rect = new RectangleF(e.MarginBounds.Left + c * width, y, width, height);
							e.Graphics.DrawRectangle(Pens.Gray, rect.X, rect.Y, rect.Width, rect.Height);
							e.Graphics.DrawString(sheet[nextRow, c].Value.ToString(), font, Brushes.Black, rect);
						}
						y += height;
						nextRow++;
					}
					if (nextRow >= sheet.UsedRows)
					{
						sheetIndex++;
						nextRow = 0;
					}
					e.HasMorePages = sheetIndex < sheets.Count;
				};
				preview.ShowDialog();
			}
		}
	}
}
