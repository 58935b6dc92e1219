// Stand-in for DevExpress (no registry serves it): tables of a document: each cell is a paragraph
// range of the text; rows, merged cells, preferred widths and borders are kept for the export.
using System;
using System.Collections.Generic;
using System.Linq;
using DevExpress.XtraRichEdit.Internal;

namespace DevExpress.XtraRichEdit.API.Native
{
	public class TableBorder
	{
		private readonly Action<TableBorderLineStyle> set;
		private TableBorderLineStyle lineStyle;

		internal TableBorder(TableBorderLineStyle initial, Action<TableBorderLineStyle> set)
		{
			lineStyle = initial;
			this.set = set;
		}

		public TableBorderLineStyle LineStyle { get => lineStyle; set { lineStyle = value; set(value); } }
	}

	public class TableBorders
	{
		internal TableBorders(Func<TableBorder> create)
		{
			Top = create(); Bottom = create(); Left = create(); Right = create();
			InsideHorizontalBorder = create(); InsideVerticalBorder = create();
		}

		public TableBorder Top { get; }
		public TableBorder Bottom { get; }
		public TableBorder Left { get; }
		public TableBorder Right { get; }
		public TableBorder InsideHorizontalBorder { get; }
		public TableBorder InsideVerticalBorder { get; }

		internal bool Any => new[] { Top, Bottom, Left, Right, InsideHorizontalBorder, InsideVerticalBorder }.Any(b => b.LineStyle != TableBorderLineStyle.None);
	}

	public class TableStyle
	{
		internal TableStyle(TableBorders borders)
		{
			TableBorders = borders;
		}

		public TableBorders TableBorders { get; }
	}

	public class TableCellBorders
	{
		internal TableCellBorders(Span cell)
		{
			// Only the bottom border exists here; DevExpress cell borders also have top, left and
			// right.
			Bottom = new TableBorder(cell.BottomBorder, s => cell.BottomBorder = s);
		}

		public TableBorder Bottom { get; }
	}

	public class TableCell
	{
		private readonly NativeDocument document;

		internal TableCell(NativeDocument document, Span span)
		{
			this.document = document;
			Span = span;
			Borders = new TableCellBorders(span);
		}

		internal Span Span { get; }

		public DocumentRange Range => document.NewRange(Span.Start, Span.Length);
		public int PreferredWidth { get => Span.PreferredWidth; set => Span.PreferredWidth = value; }
		public WidthType PreferredWidthType { get => Span.PreferredWidthType; set => Span.PreferredWidthType = value; }
		public TableCellBorders Borders { get; }
	}

	public class Table
	{
		private readonly NativeDocument document;
		private readonly TableData data;

		internal Table(NativeDocument document, TableData data)
		{
			this.document = document;
			this.data = data;
			TableBorders borders = null;
			// Every set passes on only whether any side has a line, so the table data holds one
			// on/off border flag, not a style per side as in DevExpress.
			borders = new TableBorders(() => new TableBorder(TableBorderLineStyle.Single, s => data.Borders = borders == null || borders.Any));
			Style = new TableStyle(borders);
		}

		public TableStyle Style { get; }

		public TableCell Cell(int row, int column) => new TableCell(document, data.Rows[row][column]);

		public void SetPreferredWidth(int width, WidthType type)
		{
			data.PreferredWidth = width;
			data.PreferredWidthType = type;
		}

		/// <summary>Merges the cells of a row from the first to the last into the first.</summary>
		public void MergeCells(TableCell first, TableCell last)
		{
			// Only cells of one row merge here, unlike DevExpress, which merges rectangular blocks
			// across rows; a last cell in another row gives index -1 and the ArgumentException.
			var row = data.Rows.First(r => r.Contains(first.Span));
			int from = row.IndexOf(first.Span), to = row.IndexOf(last.Span);
			if (to < from)
				throw new ArgumentException("Cells of one row, from left to right, can be merged.");
			for (int i = from + 1; i <= to; i++)
			{
				var cell = row[from + 1];
				// The first cell's mark goes, so the next cell's paragraphs join it.
				document.Model.Delete(first.Span.End - 1, 1);
				first.Span.Length += cell.Length;
				first.Span.ColSpan += cell.ColSpan;
				row.RemoveAt(from + 1);
			}
			document.Model.OnChanged();
		}

		public void BeginUpdate() => document.BeginUpdate();
		public void EndUpdate() => document.EndUpdate();
	}

	public class TableCollection
	{
		private readonly NativeDocument document;

		internal TableCollection(NativeDocument document)
		{
			this.document = document;
		}

		/// <summary>Inserts a table of empty cells (one paragraph each) at the position.</summary>
		public Table Create(DocumentPosition position, int rows, int columns, AutoFitBehaviorType autoFit)
		{
			var model = document.Model;
			int pos = model.ClampInsert(position.ToInt());
			// The table starts a paragraph of its own.
			if (pos > 0 && model.Elems[pos - 1].Ch != DocModel.ParagraphMark)
				model.InsertElems(pos++, new List<Elem> { DocModel.NewMark(model.ParagraphFormat(model.ParagraphIndexAt(pos)).Clone()) });
			var table = new TableData();
			var marks = new List<Elem>();
			for (int r = 0; r < rows; r++)
			{
				var row = new List<Span>();
				for (int c = 0; c < columns; c++)
				{
					row.Add(new Span { Start = pos + marks.Count, Length = 1, GrowAtStart = true });
					marks.Add(DocModel.NewMark(model.DefaultPara.Clone()));
				}
				table.Rows.Add(row);
			}
			if (autoFit == AutoFitBehaviorType.AutoFitToWindow)
			{
				table.PreferredWidth = 5000;
				table.PreferredWidthType = WidthType.FiftiethsOfPercent;
			}
			model.InsertElems(pos, marks);
			// The cells were placed for the text after the insert.
			model.Tables.Add(table);
			model.OnChanged();
			return new Table(document, table);
		}
	}
}
