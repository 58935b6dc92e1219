// Stand-in for DevExpress (no registry serves it): a spreadsheet workbook in memory: worksheets of
// cells holding values (text, numbers, booleans, dates) and formulas (kept as written, with the
// value last calculated by the program that wrote the file; this stand-in calculates none), and
// in-place editors (drop-down lists) of cells.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace DevExpress.Spreadsheet
{
	public enum DocumentFormat { Undefined, Xlsx }

	public enum CustomCellInplaceEditorType { ComboBox }

	/// <summary>A cell's value: empty, text, a number, a boolean or a date.</summary>
	public class CellValue
	{
		private readonly object value;

		private CellValue(object value)
		{
			this.value = value;
		}

		public static readonly CellValue Empty = new CellValue(null);

		/// <summary>Numbers are kept as double, dates as DateTime, everything else as its text.</summary>
		public static CellValue FromObject(object value)
		{
			switch (value)
			{
				case null: return Empty;
				case CellValue cell: return cell;
				case bool b: return new CellValue(b);
				case DateTime d: return new CellValue(d);
				case string s: return s.Length == 0 ? Empty : new CellValue(s);
				case IConvertible c when c.GetTypeCode() >= TypeCode.SByte && c.GetTypeCode() <= TypeCode.Decimal:
					return new CellValue(Convert.ToDouble(value, CultureInfo.InvariantCulture));
			}
			return new CellValue(Convert.ToString(value, CultureInfo.CurrentCulture));
		}

		public bool IsEmpty => value == null;
		public bool IsNumeric => value is double;
		public bool IsBoolean => value is bool;
		public bool IsText => value is string;
		public bool IsDateTime => value is DateTime;

		public double NumericValue => value is double d ? d : value is DateTime t ? t.ToOADate() : 0;
		public bool BooleanValue => value is bool b && b;
		public DateTime DateTimeValue => value is DateTime t ? t : value is double d ? DateTime.FromOADate(d) : DateTime.MinValue;
		public string TextValue => value as string;

		public override string ToString()
		{
			switch (value)
			{
				case null: return string.Empty;
				case double d: return d.ToString(CultureInfo.CurrentCulture);
				case bool b: return b ? "TRUE" : "FALSE";
				case DateTime t: return t.ToString(CultureInfo.CurrentCulture);
			}
			return (string)value;
		}
	}

	/// <summary>The values an in-place editor offers.</summary>
	public class ValueObject
	{
		private ValueObject(CellValue[] list)
		{
			List = list;
		}

		public CellValue[] List { get; }

		public static ValueObject CreateListSource(CellValue[] values) => new ValueObject(values);
	}

	internal class CellData
	{
		public CellValue Value = CellValue.Empty;
		public string Formula = string.Empty;
	}

	/// <summary>One cell of a worksheet.</summary>
	public class CellRange
	{
		private readonly Worksheet sheet;

		internal CellRange(Worksheet sheet, int row, int column)
		{
			this.sheet = sheet;
			RowIndex = row;
			ColumnIndex = column;
		}

		public int RowIndex { get; }
		public int ColumnIndex { get; }

		public CellValue Value
		{
			get => sheet.Data(RowIndex, ColumnIndex)?.Value ?? CellValue.Empty;
			set => sheet.Set(RowIndex, ColumnIndex, value ?? CellValue.Empty, string.Empty);
		}

		/// <summary>The formula ("=A1+B1"); empty for a plain value. A formula set keeps the old value until the file is calculated elsewhere.</summary>
		public string Formula
		{
			get => sheet.Data(RowIndex, ColumnIndex)?.Formula ?? string.Empty;
			set => sheet.Set(RowIndex, ColumnIndex, Value, value ?? string.Empty);
		}

		public void SetValue(object value) => Value = CellValue.FromObject(value);
	}

	public class CustomCellInplaceEditor
	{
		internal CustomCellInplaceEditor(CellRange range, CustomCellInplaceEditorType type, ValueObject values)
		{
			Range = range;
			EditorType = type;
			Values = values;
		}

		public CellRange Range { get; }
		public CustomCellInplaceEditorType EditorType { get; }
		public ValueObject Values { get; }
	}

	public class CustomCellInplaceEditorCollection : IEnumerable<CustomCellInplaceEditor>
	{
		private readonly List<CustomCellInplaceEditor> editors = new List<CustomCellInplaceEditor>();
		private readonly Action changed;

		internal CustomCellInplaceEditorCollection(Action changed)
		{
			this.changed = changed;
		}

		public void Add(CellRange range, CustomCellInplaceEditorType type, ValueObject values)
		{
			editors.RemoveAll(e => e.Range.RowIndex == range.RowIndex && e.Range.ColumnIndex == range.ColumnIndex);
			editors.Add(new CustomCellInplaceEditor(range, type, values));
			changed();
		}

		internal CustomCellInplaceEditor At(int row, int column) => editors.FirstOrDefault(e => e.Range.RowIndex == row && e.Range.ColumnIndex == column);

		public IEnumerator<CustomCellInplaceEditor> GetEnumerator() => editors.GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => editors.GetEnumerator();
	}

	public class WorksheetPrintOptions
	{
		public bool FitToPage { get; set; }
	}

	public class Worksheet
	{
		private readonly Workbook workbook;
		internal readonly SortedDictionary<long, CellData> Cells = new SortedDictionary<long, CellData>();
		private bool visible = true;

		internal Worksheet(Workbook workbook, string name)
		{
			this.workbook = workbook;
			Name = name;
			CustomCellInplaceEditors = new CustomCellInplaceEditorCollection(() => workbook.OnChanged(null));
		}

		public string Name { get; set; }
		public int Index => workbook.Worksheets.IndexOf(this);
		public bool Visible { get => visible; set { visible = value; workbook.OnChanged(null); } }
		public WorksheetPrintOptions PrintOptions { get; } = new WorksheetPrintOptions();
		public CustomCellInplaceEditorCollection CustomCellInplaceEditors { get; }

		public CellRange this[int row, int column]
		{
			get
			{
				if (row < 0 || column < 0)
					throw new ArgumentOutOfRangeException(row < 0 ? nameof(row) : nameof(column));
				return new CellRange(this, row, column);
			}
		}

		private static long Key(int row, int column) => ((long)row << 20) | (uint)column;

		internal CellData Data(int row, int column) => Cells.TryGetValue(Key(row, column), out var data) ? data : null;

		internal void Set(int row, int column, CellValue value, string formula)
		{
			var old = Data(row, column) ?? new CellData();
			if (value.IsEmpty && string.IsNullOrEmpty(formula))
				Cells.Remove(Key(row, column));
			else
				Cells[Key(row, column)] = new CellData { Value = value, Formula = formula };
			workbook.OnChanged(new CellChange(this, row, column, old));
		}

		/// <summary>Rows and columns in use (the count of each, from 0).</summary>
		internal int UsedRows => Cells.Count == 0 ? 0 : (int)(Cells.Keys.Max() >> 20) + 1;
		internal int UsedColumns => Cells.Count == 0 ? 0 : Cells.Keys.Max(k => (int)(k & 0xFFFFF)) + 1;

		internal IEnumerable<Tuple<int, int, CellData>> UsedCells => Cells.Select(c => Tuple.Create((int)(c.Key >> 20), (int)(c.Key & 0xFFFFF), c.Value));
	}

	internal class CellChange
	{
		public CellChange(Worksheet sheet, int row, int column, CellData old)
		{
			Sheet = sheet;
			Row = row;
			Column = column;
			Old = old;
		}

		public Worksheet Sheet { get; }
		public int Row { get; }
		public int Column { get; }
		public CellData Old { get; }
	}

	public class WorksheetCollection : IEnumerable<Worksheet>
	{
		private readonly List<Worksheet> sheets = new List<Worksheet>();
		private readonly Workbook workbook;

		internal WorksheetCollection(Workbook workbook)
		{
			this.workbook = workbook;
		}

		public int Count => sheets.Count;

		/// <summary>The worksheet at the index (null when there is none).</summary>
		public Worksheet this[int index] => index >= 0 && index < sheets.Count ? sheets[index] : null;

		/// <summary>The worksheet of the name, ignoring case (null when there is none).</summary>
		public Worksheet this[string name] => sheets.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));

		public Worksheet Add(string name)
		{
			// A name already in use is accepted here, and the name indexer then finds the first
			// sheet with it. The DevExpress collection rejects a duplicate sheet name.
			var sheet = new Worksheet(workbook, name ?? "Sheet" + (sheets.Count + 1));
			sheets.Add(sheet);
			workbook.OnChanged(null);
			return sheet;
		}

		internal int IndexOf(Worksheet sheet) => sheets.IndexOf(sheet);

		internal void Clear() => sheets.Clear();

		public IEnumerator<Worksheet> GetEnumerator() => sheets.GetEnumerator();
		IEnumerator IEnumerable.GetEnumerator() => sheets.GetEnumerator();
	}

	public class WorkbookSaveOptions
	{
		public string CurrentFileName { get; set; }
	}

	public class WorkbookOptions
	{
		public WorkbookSaveOptions Save { get; } = new WorkbookSaveOptions();
	}

	public interface IWorkbook
	{
		WorksheetCollection Worksheets { get; }
		WorkbookOptions Options { get; }
	}

	public class Workbook : IWorkbook
	{
		public Workbook()
		{
			Worksheets = new WorksheetCollection(this);
			Worksheets.Add("Sheet1");
		}

		public WorksheetCollection Worksheets { get; }
		public WorkbookOptions Options { get; } = new WorkbookOptions();

		/// <summary>Raised after each change of a cell (with the change) or of the sheets (null).</summary>
		internal event Action<CellChange> Changed;

		internal void OnChanged(CellChange change) => Changed?.Invoke(change);

		/// <summary>Reads an XLSX file; its sheets replace the workbook's.</summary>
		public void LoadDocument(byte[] content)
		{
			Worksheets.Clear();
			// The content is always read as XLSX. The DevExpress workbook also loads other formats
			// such as XLS and CSV.
			Internal.XlsxFile.Read(this, content);
			if (Worksheets.Count == 0)
				Worksheets.Add("Sheet1");
			OnChanged(null);
		}

		public byte[] SaveDocument(DocumentFormat format)
		{
			// Only XLSX is written here. The DevExpress workbook also saves formats such as XLS
			// and CSV.
			if (format != DocumentFormat.Xlsx)
				throw new NotSupportedException($"Workbooks in the format {format} can't be written.");
			return Internal.XlsxFile.Write(this);
		}

		public void CreateNewDocument()
		{
			Worksheets.Clear();
			Worksheets.Add("Sheet1");
			OnChanged(null);
		}
	}
}
