' Exports a Table of a business item to an Excel worksheet by writing it to a tab-separated
' Unicode text file in the portal's temp path and importing that file into a new workbook. Export
' drives the sequence: it checks that Excel is installed, opens the workbook, lets ChooseSheet
' pick the target sheet, calls OnBeforeExport, writes and imports the file, calls OnAfterExport,
' then names the sheet and shows Excel. Line breaks and tabs inside values are swapped for
' placeholders by ReplaceText before writing and restored in the sheet after import. Derived
' classes hook in through the overridable members and protected properties, and failures go
' through HandleException, which closes Excel and rethrows as a BW2Exception.
Imports System.Runtime.InteropServices
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global


Namespace Tools.OfficeIntegration.Excel
	Public Class Export

		Private m_BItem As BusinessItem = Nothing
		Protected m_Table As Table = Nothing
		Private m_xlBook As Workbook
		Private m_xlSheet As Workbook.Sheet
		Private m_StartColumnIndex As Integer = 1
		Private m_StartRowIndex As Integer = 1


		''' <summary>
		''' Default constructor
		''' </summary>
		Public Sub New(ByVal BItem As BusinessItem, ByVal Table As Table)
			m_BItem = BItem
			m_Table = Table
		End Sub

		''' <summary>
		''' Releases the sheet and closes the workbook without saving; errors are swallowed because
		''' this runs while another error is already being reported. Setting the fields to Nothing
		''' also keeps Export's Finally block from releasing a workbook closed here.
		''' </summary>
		Protected Sub CloseExcel()
			Try
				If Not m_xlSheet Is Nothing Then
					m_xlSheet.Release()
					m_xlSheet = Nothing
				End If
				If Not m_xlBook Is Nothing Then
					m_xlBook.Close(False)
					m_xlBook = Nothing
				End If
			Catch
				' ignore all exceptions
			End Try
		End Sub

		Protected Sub HandleException(ByVal Ex As Exception, ByVal ExceptionCaptionKey As String, ByVal CheckExcelInstalled As Boolean)
			Dim Msg As String = m_BItem.GetCaptionByKey(ExceptionCaptionKey)
			' When CheckExcelInstalled is set and Excel is missing, the not-installed caption
			' takes the place of the exception message in the text shown.
			If CheckExcelInstalled AndAlso Not Application.ExcelInstalled Then
				Msg &= " " & Utilities.GetApplicationNotInstalledCaption(m_BItem.Portal, "Excel")
			Else
				Msg &= " " & Ex.Message
			End If
			CloseExcel()
			m_BItem.Portal.Trace.Log(Msg, Me)
			' The exception is thrown inside the delegate handed to ExecuteAsInteractive, not
			' directly from this method.
			m_BItem.ExecuteAsInteractive(Of IInteractive)(Sub(i As IInteractive) Throw New BW2Exception(Msg, Ex), Me)
		End Sub

		''' <summary>
		''' Gets the worksheet the data is exported to.
		''' </summary>
		Protected ReadOnly Property Sheet() As Workbook.Sheet
			Get
				Return m_xlSheet
			End Get
		End Property

		''' <summary>
		''' need for working in derived classes
		''' </summary>
		''' <value></value>
		''' <remarks></remarks>
		Protected ReadOnly Property BusinessItem() As BusinessItem
			Get
				Return m_BItem
			End Get
		End Property

		''' <summary>
		''' Gets the index of the first column where the headers will be placed
		''' </summary>
		Protected ReadOnly Property StartColumnIndex() As Integer
			Get
				Return m_StartColumnIndex
			End Get
		End Property

		''' <summary>
		''' Gets the index of the first row where the headers will be placed
		''' </summary>
		Protected ReadOnly Property StartRowIndex() As Integer
			Get
				Return m_StartRowIndex
			End Get
		End Property

		''' <summary>
		''' Returns one Excel column type code per table column, in column order, for ImportCSVData.
		''' The path is TempPath concatenated directly with FileName, so TempPath is expected to end
		''' with a directory separator.
		''' </summary>
		Protected Overridable Function WriteCSVFile(ByVal FileName As String) As Integer()
			' create the table exports directory, if one does not exist
			If Not System.IO.Directory.Exists(m_BItem.Portal.TempPath) Then System.IO.Directory.CreateDirectory(m_BItem.Portal.TempPath)

			' open the file and excel application
			Dim ColumnsType(m_Table.Columns.Count - 1) As Integer
			Dim fs As New System.IO.FileStream(m_BItem.Portal.TempPath & FileName, System.IO.FileMode.Create)
			Dim s As New System.IO.StreamWriter(fs, System.Text.Encoding.Unicode)
			Try
				Dim HeaderString(m_Table.Columns.Count - 1) As String
				For i As Integer = 0 To m_Table.Columns.Count - 1
					Dim Column As Column = m_Table.Columns.Column(i)
					Select Case Column.DataType
						Case DataTypeEnum.tInteger
							ColumnsType(i) = ColumnTypeEnum.Values.Text
						Case DataTypeEnum.tDate
							ColumnsType(i) = ColumnTypeEnum.Values.Text
						Case DataTypeEnum.tDecimal, DataTypeEnum.tDouble
							ColumnsType(i) = ColumnTypeEnum.Values.Text
						Case DataTypeEnum.tBoolean, DataTypeEnum.tLong, DataTypeEnum.tInteger
							ColumnsType(i) = ColumnTypeEnum.Values.Text
						Case DataTypeEnum.tString, DataTypeEnum.tString
							' Only string columns are imported as SmartTextColored; every other
							' data type is imported as Text.
							ColumnsType(i) = ColumnTypeEnum.Values.SmartTextColored
						Case Else
							ColumnsType(i) = ColumnTypeEnum.Values.Text
					End Select
					HeaderString(i) = Column.Name
				Next

				s.WriteLine(Join(HeaderString, vbTab))
				For j As Integer = 0 To m_Table.RowCount - 1
					Dim RowString(m_Table.Columns.Count - 1) As String

					For i As Integer = 0 To m_Table.Columns.Count - 1
						Dim Column As Column = m_Table.Columns.Column(i)
						Dim ColumnValue As String = ""
						Dim Value As Object = m_Table.GetValue(j, i)
						Select Case Column.DataType
							Case DataTypeEnum.tInteger
								ColumnValue = CInt(Value)
							Case DataTypeEnum.tDate
								' Dates are written in a fixed sortable format, so the text does
								' not depend on the current culture.
								ColumnValue = Format(Value, "yyyy-MM-dd HH:mm:ss")
							Case DataTypeEnum.tDecimal, DataTypeEnum.tDouble
								ColumnValue = CDec(Value)
							Case DataTypeEnum.tBoolean, DataTypeEnum.tLong, DataTypeEnum.tInteger
								' CLng turns a Boolean True into -1 and False into 0.
								ColumnValue = CLng(Value)
							Case DataTypeEnum.tString, DataTypeEnum.tString
								ColumnValue = CType(Value, String)
						End Select

						' Values of data types not handled in this Select stay empty strings.
						RowString(i) = ReplaceText(ColumnValue)
					Next
					s.WriteLine(Join(RowString, vbTab))
				Next
				Return ColumnsType

			Finally
				' Closing the writer flushes it before the underlying file stream is closed.
				s.Close()
				fs.Close()
			End Try
		End Function


		Protected Overridable Sub OnBeforeExport()
		End Sub

		Protected Overridable Sub OnAfterExport()
		End Sub

		''' <summary>
		''' Start indexes are 1-based and default to the top-left cell; they are kept in fields so
		''' overrides can read them through StartRowIndex and StartColumnIndex.
		''' </summary>
		Public Sub Export(Optional ByVal StartColumnIndex As Integer = 1, Optional ByVal StartRowIndex As Integer = 1)
			m_StartColumnIndex = StartColumnIndex
			m_StartRowIndex = StartRowIndex

			' first, check the installed version of Excel
			If Not Application.ExcelInstalled Then
				m_BItem.ExecuteAsInteractive(Of IInteractive)(Sub(i As IInteractive) Throw New BW2Exception(Utilities.GetApplicationNotInstalledCaption(m_BItem.Portal, "Excel")), Me)
				Exit Sub
			End If

			Dim CSVFileName As String = ""
			Try
				CSVFileName = Guid.NewGuid.ToString & ".csv"
				m_BItem.Application.Hourglass()
				m_BItem.Application.StatusProgressVisible = True

				m_BItem.UpdateProgressBar(10, "OpenExcel")
				m_xlBook = New Workbook(m_BItem.Portal)

				m_xlSheet = ChooseSheet()
				OnBeforeExport()

				Try
					m_BItem.UpdateProgressBar(20, "ExportData")
					'start output
					Dim ColumnsType = Me.WriteCSVFile(CSVFileName)

					m_BItem.UpdateProgressBar(40, "ExportData")
					' The import places the header row at StartRowIndex and StartColumnIndex, so
					' OnAfterExport already sees the data in the sheet.
					m_xlBook.ImportCSVData(m_xlSheet, CSVFileName, m_StartRowIndex, m_StartColumnIndex, ColumnsType)

					m_BItem.UpdateProgressBar(70, "ExportData")
					OnAfterExport()

					m_BItem.UpdateProgressBar(90, "ExportData")
					m_xlSheet.Name = m_BItem.GetCaptionByKey("BW2ExcelTableSheetName")
					'replace back CRs and tabs in text
					Try
						' Restores the placeholders written by ReplaceText: "[{||||}]" becomes a
						' line feed and "[{||--}]" a tab inside the cells. A failure here is only
						' logged, so the export still completes.
						m_xlSheet.ReplaceText("[{||||}]", Chr(10))
						m_xlSheet.ReplaceText("[{||--}]", Chr(9))
					Catch ex As Exception
						m_BItem.Portal.Trace.Log(ex, Me)
					End Try
					'force smart wrap text in 'rows' vertical alignment
					m_xlSheet.RowsVerticalAlignment = Workbook.VerticalAlignment.Top
					m_xlSheet.SelectCell(1, 1)

				Catch Ex As Exception
					' Excel is known to be installed at this point, so the real exception message
					' is shown.
					Me.HandleException(Ex, "ActionFailed", False)
					Exit Sub
				End Try

				' show Excel
				m_xlBook.Application.Show()
			Catch Ex As Exception
				' Errors before the inner block, such as opening the workbook, pass True so that a
				' missing Excel installation is reported instead of the raw message.
				Me.HandleException(Ex, "ActionFailed", True)
				Exit Sub
			Finally
				m_BItem.Application.EndHourglass()
				m_BItem.Application.StatusProgressVisible = False

				' After a successful CloseExcel, m_xlBook is Nothing and only the temp file
				' cleanup remains; errors while deleting the file are ignored.
				If Not m_xlBook Is Nothing Then m_xlBook.Release()
				Try
					If CSVFileName <> "" AndAlso System.IO.File.Exists(m_BItem.Portal.TempPath & CSVFileName) Then FileFunctions.DeleteFile(m_BItem.Portal.TempPath & CSVFileName)
				Catch
				End Try
			End Try

		End Sub

		Protected Overridable Function ChooseSheet() As Workbook.Sheet
			' The default picks sheet 1; derived classes can override this to export to another
			' sheet.
			Return m_xlBook.GetSheet(1)
		End Function

		Private Function ReplaceText(ByVal Text As String) As String
			Text = If(Text, "")

			If Text.StartsWith("{\rtf") Then
				Text = TextConverter.RTFToText(Text)
			ElseIf Text.StartsWith("<bw2html") Then
				Text = FormattedTextConverter.Html2Text(Text)
			End If

			' CRLF is replaced first so one Windows line break becomes one placeholder: "a", CRLF,
			' "b" gives "a[{||||}]b", not two placeholders. Tabs are replaced because tab is the
			' column separator of the file.
			Text = Replace(Text, Chr(13) & Chr(10), "[{||||}]")
			Text = Replace(Text, Chr(13), "[{||||}]")
			Text = Replace(Text, Chr(10), "[{||||}]")
			Text = Replace(Text, Chr(9), "[{||--}]")

			Return Text
		End Function


	End Class

End Namespace
