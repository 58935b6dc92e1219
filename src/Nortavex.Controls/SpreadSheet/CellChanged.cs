/*
 * Event argument for one edited spreadsheet cell: sheet index and name, column and row index, and
 * the new and previous value and formula. Each property keeps its value in the base class indexer
 * under a key equal to the property name. Getters convert back with Convert, so a null string
 * reads as an empty string and a null number as 0. The constructor is internal and the setters
 * private, so values are fixed once the event argument is built inside this assembly.
 */
using System;
using System.Collections;
using System.ComponentModel;
using OblaTec.BW2Browser.Forms;

namespace Nortavex.Controls.SpreadSheet
{
	public class CellChanged : ControlEventArg
	{
		[Description("Gets the index of the worksheet that contains the cell.")]
		public int SheetIndex
		{
			get
			{
				// Stored under "SheetIndex" and read back through Convert.ToInt32.
				return Convert.ToInt32(base["SheetIndex"]);
			}
			private set
			{
				base["SheetIndex"] = value;
			}
		}

		[Description("Gets the name of the worksheet that contains the cell.")]
		public string SheetName
		{
			get
			{
				return Convert.ToString(base["SheetName"]);
			}
			private set
			{
				base["SheetName"] = value;
			}
		}

		[Description("Gets the index of the column that contains the cell.")]
		public int ColumnIndex
		{
			get
			{
				return Convert.ToInt32(base["ColumnIndex"]);
			}
			private set
			{
				base["ColumnIndex"] = value;
			}
		}

		[Description("Gets the index of the row that contains the cell.")]
		public int RowIndex
		{
			get
			{
				return Convert.ToInt32(base["RowIndex"]);
			}
			private set
			{
				base["RowIndex"] = value;
			}
		}

		[Description("Gets the value currently contained in the cell.")]
		public string Value
		{
			get
			{
				return Convert.ToString(base["Value"]);
			}
			private set
			{
				base["Value"] = value;
			}
		}

		[Description("Gets the formula that is currently contained in the cell.")]
		public string Formula
		{
			get
			{
				return Convert.ToString(base["Formula"]);
			}
			private set
			{
				base["Formula"] = value;
			}
		}

		[Description("Gets the cell's previous value.")]
		public string OldValue
		{
			get
			{
				return Convert.ToString(base["OldValue"]);
			}
			private set
			{
				base["OldValue"] = value;
			}
		}

		[Description("Gets the cell's previous formula.")]
		public string OldFormula
		{
			get
			{
				return Convert.ToString(base["OldFormula"]);
			}
			private set
			{
				base["OldFormula"] = value;
			}
		}

		/// <summary>
		/// The parameters share the property names, so `this.` is needed to assign the properties
		/// rather than the parameters. "CellChanged" is passed to the base as the event name.
		/// </summary>
		internal CellChanged(int SheetIndex, string SheetName, int ColumnIndex, int RowIndex, string Value, string Formula, string OldValue, string OldFormula)
			: base("CellChanged", null)
		{
			this.SheetIndex = SheetIndex;
			this.SheetName = SheetName;
			this.ColumnIndex = ColumnIndex;
			this.RowIndex = RowIndex;
			this.Value = Value;
			this.Formula = Formula;
			this.OldValue = OldValue;
			this.OldFormula = OldFormula;
		}
	}
}
