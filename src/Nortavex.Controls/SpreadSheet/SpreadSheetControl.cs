/*
 * Wraps a DevExpress spreadsheet inside a host container control. Committed cell edits are
 * forwarded to the container as CellChanged events, and protection warnings are suppressed. Cells
 * can be read or written by worksheet and column/row index. Every reader, the Modified getter and
 * the saver first close the in-place editor, so text still being typed is committed before it is
 * read. Documents load from and save to xlsx byte arrays. The caption key and width round-trip
 * through the binary layout stream, and the caption members serve ICaptionControl.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using DevExpress.Spreadsheet;
using DevExpress.XtraSpreadsheet;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml;
using Nortavex.Utils;

namespace Nortavex.Controls.SpreadSheet
{
   [DesignerCategory("SpecializedControls")]
   public class SpreadSheetControl : WindowsWrapperControl, ICaptionControl
   {
      /// <summary>
      /// Static, so every instance writes to the same trace source.
      /// </summary>
      protected static TraceSource tsControls = new TraceSource("Client.Controls");

      protected SpreadsheetControl spreadsheet;

      /// <summary>
      /// These caption fields are persisted by OnGetLayoutStream and restored by OnSetLayoutStream.
      /// </summary>
      private string m_CaptionKey = null;
      private int m_CaptionWidth = 1;
      private string m_CurrentCaption = null;

      public SpreadSheetControl(ControlContainer c) : base(c)
      {
         this.EditItemGUID = "9e61d255-5ccd-4b5e-88b0-d799cd172c36";
         ReadOnly = false;

         spreadsheet = new SpreadsheetControl();
         SetInnerControl(spreadsheet);

         // Both handlers are removed again in OnDispose before the inner control is disposed.
         spreadsheet.CellValueChanged += OnCellValueChanged;
         spreadsheet.ProtectionWarning += OnProtectionWarning;
      }

      private void OnCellValueChanged(Object sender, SpreadsheetCellEventArgs e)
      {
         // Notifications raised when the in-place editor is entered are not forwarded; only the
         // other actions become CellChanged events.
         if (e.Action == CellValueChangedAction.EnterInplaceEditor)
            return;
         CellChanged cc = new CellChanged(e.Worksheet.Index, e.SheetName, e.ColumnIndex, e.RowIndex, e.Value.ToString(),
            e.Formula, e.OldValue.ToString(), e.OldFormula);
         Container.RaiseControlEvent(this, cc);
      }

      void OnProtectionWarning(object sender, System.ComponentModel.HandledEventArgs e)
      {
         // Marking the event handled suppresses the spreadsheet's own protection warning.
         e.Handled = true;
      }

      /// <summary>
      /// Adds a combo box editor to one cell, listing the given strings. The cell indexer takes row
      /// first, so columnIndex 2 and rowIndex 0 select C1.
      /// </summary>
      public void SetCellCombobox(int worksheetIndex, int columnIndex, int rowIndex, IEnumerable<string> values)
      {
         var wk = spreadsheet.Document;
         CellRange cr;
         // Throws ArgumentException when the worksheet lookup returns null.
         if (wk.Worksheets[worksheetIndex] == null)
            throw new ArgumentException("worksheetIndex");
         ValueObject v = ValueObject.CreateListSource(values.Select(x => CellValue.FromObject(x)).ToArray());
         cr = wk.Worksheets[worksheetIndex][rowIndex, columnIndex];
         wk.Worksheets[worksheetIndex].CustomCellInplaceEditors.Add(cr, CustomCellInplaceEditorType.ComboBox, v);
      }

      /// <summary>
      /// Unlike the readers, the setters do not close the in-place editor first.
      /// </summary>
      public void SetCellValue(int worksheetIndex, int columnIndex, int rowIndex, object value)
      {
         var wk = spreadsheet.Document;
         CellRange c;
         if (wk.Worksheets[worksheetIndex] == null)
            throw new ArgumentException("worksheetIndex");
         c = wk.Worksheets[worksheetIndex][rowIndex, columnIndex];
         c.SetValue(value);
      }

      public void SetCellValue(string worksheetName, int columnIndex, int rowIndex, object value)
      {
         var wk = spreadsheet.Document;
         if (wk.Worksheets[worksheetName] == null)
            throw new ArgumentException("worksheetName");
         CellRange cout = wk.Worksheets[worksheetName][rowIndex, columnIndex];
         cout.SetValue(value);
      }

      /// <summary>
      /// CloseEditor commits any pending in-place edit first, so the returned text includes what
      /// the user just typed.
      /// </summary>
      public string GetCellValue(int worksheetIndex, int columnIndex, int rowIndex)
      {
         CloseEditor();
         var wk = spreadsheet.Document;
         if (wk.Worksheets[worksheetIndex] == null)
            throw new ArgumentException("worksheetIndex");
         CellValue cc = wk.Worksheets[worksheetIndex][rowIndex, columnIndex].Value;
         return cc.ToString();
      }

      public string GetCellValueAsString(int worksheetIndex, int columnIndex, int rowIndex)
      {
         return GetCellValue(worksheetIndex, columnIndex, rowIndex);
      }

      /// <summary>
      /// These three parse the cell's text form with Convert, using the current culture; text that
      /// isn't a number throws FormatException or OverflowException.
      /// </summary>
      public decimal GetCellValueAsDecimal(int worksheetIndex, int columnIndex, int rowIndex)
      {
         return Convert.ToDecimal(GetCellValue(worksheetIndex, columnIndex, rowIndex));
      }

      public int GetCellValueAsInt32(int worksheetIndex, int columnIndex, int rowIndex)
      {
         return Convert.ToInt32(GetCellValue(worksheetIndex, columnIndex, rowIndex));
      }

      public long GetCellValueAsInt64(int worksheetIndex, int columnIndex, int rowIndex)
      {
         return Convert.ToInt64(GetCellValue(worksheetIndex, columnIndex, rowIndex));
      }

      /// <summary>
      /// The boolean and date readers use the typed cell value directly instead of parsing text.
      /// </summary>
      public bool GetCellValueAsBoolean(int worksheetIndex, int columnIndex, int rowIndex)
      {
         CloseEditor();
         var wk = spreadsheet.Document;
         if (wk.Worksheets[worksheetIndex] == null)
            throw new ArgumentException("worksheetIndex");
         return wk.Worksheets[worksheetIndex][rowIndex, columnIndex].Value.BooleanValue;
      }

      public DateTime GetCellValueAsDateTime(int worksheetIndex, int columnIndex, int rowIndex)
      {
         CloseEditor();
         var wk = spreadsheet.Document;
         if (wk.Worksheets[worksheetIndex] == null)
            throw new ArgumentException("worksheetIndex");
         return wk.Worksheets[worksheetIndex][rowIndex, columnIndex].Value.DateTimeValue;
      }

      public string GetCellFormula(int worksheetIndex, int columnIndex, int rowIndex)
      {
         CloseEditor();
         var wk = spreadsheet.Document;
         if (wk.Worksheets[worksheetIndex] == null)
            throw new ArgumentException("worksheetIndex");
         var i = wk.Worksheets[worksheetIndex][rowIndex, columnIndex];
         return i.Formula;
      }

      private void CloseEditor()
      {
         spreadsheet.CloseCellEditor(CellEditorEnterValueMode.Default);
      }

      /// <summary>
      /// Load errors are traced and swallowed, so the caller is not told that loading failed.
      /// </summary>
      public void LoadContent(byte[] content)
      {
         tsControls.TraceEvent(TraceEventType.Verbose, 0, "Loading spreadsheet");
         try
         {
            spreadsheet.LoadDocument(content);
         }
         catch (Exception e)
         {
            tsControls.TraceEvent(TraceEventType.Error, 1, "Failed to load spreadsheet: {0}", e);
         }
      }

      /// <summary>
      /// Save errors are traced and then rethrown to the caller.
      /// </summary>
      public byte[] SaveDocumentAsBinary()
      {
         CloseEditor();
         try
         {
            return spreadsheet.SaveDocument(DocumentFormat.Xlsx);
         }
         catch (Exception e)
         {
            tsControls.TraceEvent(TraceEventType.Error, 1, "Failed to save spreadsheet: {0}", e);
            throw;
         }
      }

      /// <summary>
      /// The getter commits the pending edit first, so an edit still in progress counts as a
      /// modification.
      /// </summary>
      public override bool Modified
      {
         get
         {
            CloseEditor();
            return spreadsheet.Modified;
         }
         set { spreadsheet.Modified = value; }
      }

      public string DocumentName
      {
         get { return spreadsheet.Document.Options.Save.CurrentFileName; }
         set { spreadsheet.Document.Options.Save.CurrentFileName = value; }
      }

      protected override void OnReadOnlyChanged()
      {
         base.OnReadOnlyChanged();

         spreadsheet.ReadOnly = ReadOnly;
      }


      #region Initialize Helpers.

      /// <summary>
      /// Clears the whole spreadsheet control with all its content.
      /// </summary>
      public void Clear()
      {
         spreadsheet.CreateNewDocument();
      }

      /// <summary>
      /// This method shows the print preview
      /// </summary>
      public void Print()
      {
         spreadsheet.ShowPrintPreview();
      }

      /// <summary>
      /// Hides every other sheet, shows the preview, then restores each sheet's saved visibility.
      /// With three sheets and worksheetIndex 1, only the second sheet is visible while the preview
      /// is open. FitToPage is set on every sheet and stays set afterwards.
      /// </summary>
      public void Print(int worksheetIndex)
      {
         var ht = new Dictionary<Worksheet, bool>();
         var rw = spreadsheet.Document.Worksheets;
         Worksheet wk;
         bool b;
         for (int i = 0; i < rw.Count; i++)
         {
            wk = rw[i];
            b = wk.Visible;
            ht.Add(wk, b); // remember the visible status
            wk.Visible = (wk.Index == worksheetIndex);
            wk.PrintOptions.FitToPage = true;
         }
         spreadsheet.ShowPrintPreview();
         foreach (var kv in ht)
            kv.Key.Visible = kv.Value; // restore the visible status
      }
      #endregion

      public void ApplySettings(SpreadSheetControlSettings settings)
      {
         spreadsheet.Options.View.ShowColumnHeaders = settings.ShowColumnHeaders;
         spreadsheet.Options.View.ShowRowHeaders = settings.ShowRowHeaders;
      }

      /// <summary>
      /// Handlers are removed before the inner control is disposed, so no events reach this wrapper
      /// afterwards.
      /// </summary>
      protected override void OnDispose()
      {
         spreadsheet.CellValueChanged -= OnCellValueChanged;
         spreadsheet.ProtectionWarning -= OnProtectionWarning;

         spreadsheet.Dispose();

         base.OnDispose();
      }

      #region ICaptionControl Members

      /// <summary>
      /// Always false.
      /// </summary>
      public bool AutoDrawCaption
      {
         get { return false; }
      }

      public string CaptionKey
      {
         get { return m_CaptionKey; }
         set { m_CaptionKey = value; }
      }

      public int CaptionWidth
      {
         get { return m_CaptionWidth; }
         // Changing the width resizes the control and repaints it.
         set
         {
            m_CaptionWidth = value;
            ResizeControl();
            Refresh();
         }
      }

      public string CurrentCaption
      {
         get { return m_CurrentCaption; }
         set
         {
            m_CurrentCaption = value;
            Refresh();
         }
      }
      #endregion

      #region Control Extensions

      /// <summary>
      /// Reads the layout in the order OnGetLayoutStream writes it: int version, string key, int
      /// width, bool visible. The version and visible values are read and discarded. Any read error
      /// is swallowed, which can leave the key read but the width unchanged.
      /// </summary>
      protected override void OnSetLayoutStream(ref BinaryReader Reader)
      {
         try
         {
            Reader.ReadInt32(); // Version
            m_CaptionKey = Reader.ReadString();
            m_CaptionWidth = Reader.ReadInt32();
            Reader.ReadBoolean(); // Visible
         }
         catch { }
      }

      protected override void OnGetLayoutStream(ref BinaryWriter Writer)
      {
         Writer.Write(1); // Version
         // A null key is written as "", because BinaryWriter.Write(string) throws on null.
         Writer.Write(m_CaptionKey ?? "");
         Writer.Write(m_CaptionWidth);
         Writer.Write(true); // Visible
      }

      /// <summary>
      /// Writes nothing without a context. The element is named after the runtime type, and the
      /// width is set to 100% only when LayoutHint is empty.
      /// </summary>
      protected override void OnExportLayout(XmlTextWriter tw, ExportContext Context)
      {
         if (Context == null)
            return;
         tw.WriteStartElement(GetType().ToString());
         WriteControlAttributes(tw, Context);
         if (LayoutHint == "")
            tw.WriteAttributeString("Width", "100%");
         tw.WriteEndElement();
      }
      #endregion
   }
}
