' Exports the tree grid's data to Excel in two stages: it writes a tab-separated, UTF-16 temporary
' file, then has a workbook import it. Export drives the sequence. It filters the column and
' row-group headers and hands them to the file writer, which also fills one import code per
' column. It then opens an optional template workbook and imports the file at a marker cell. After
' import it restores the line breaks and tabs that were escaped while writing, and formats the
' columns in the same order the file used. The constructor captures the grid's headers, nodes and
' inner table, which every helper reads as shared state, and the temporary file is deleted whether
' the export succeeds or fails.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools.OfficeIntegration
Imports OblaTec.BW2Browser.Tools.OfficeIntegration.Excel
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Global

Public Class ExcelExporter
    Implements IExcelExporter

#Region " Export Members Class "


#Region " Utility Subs "

    ''' <summary>
    ''' Escapes characters that would break the tab-separated layout: CR/LF pairs, lone CR and lone
    ''' LF become one marker and tabs become another, and Export turns them back into a line feed
    ''' and a tab after import. CR/LF is replaced first so a pair yields a single marker instead of
    ''' two. Rich-text values are converted to plain text before escaping.
    ''' </summary>
    Private Function ReplaceText(ByVal Text As String) As String
        ' Concatenating with an empty string turns a Nothing argument into an empty string, so the
        ' string calls below do not fail on null.
        Text = Text & ""

        If Text.StartsWith("{\rtf") Then
            Text = TextConverter.RTFToText(Text)
        End If

        Text = Replace(Text, vbCrLf, "[{||||}]")
        Text = Replace(Text, vbCr, "[{||||}]")
        Text = Replace(Text, vbLf, "[{||||}]")
        Text = Replace(Text, vbTab, "[{||--}]")

        Return Text
    End Function

    ''' <summary>
    ''' Writes the header line(s) and one line per visited tree node, and returns through Datatypes
    ''' one import code per output column. Group columns come first, then data columns, and Export
    ''' formats the sheet in that same order.
    ''' </summary>
    Private Sub ExcelExportWriteCSVFile(ByVal FileName As String, ByVal GroupedColumns As ArrayList, ByVal Columns As ArrayList, ByRef Datatypes() As Integer)
        Dim currentLanguage As String = Portal.CurrentInstance.User.CurrentLanguage

        ' Maps a flag's picture name to its caption in the user's current language, so flag
        ' columns export readable text instead of the stored key; when a picture name repeats,
        ' only the first caption is kept.
        Dim flagsToDisplayLong As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim tblFlagsQuery = Portal.CurrentInstance.GetTableNoCacheUpdate("SELECT Dimension_ID, Dimension_PictureName, Caption_Caption" & currentLanguage &
                                                           " FROM terpDimensions" &
                                                           " JOIN terpCaptions ON Dimension_ID = Caption_ID" &
                                                           " WHERE Dimension_BOID = " &
                                                           Portal.CurrentInstance.GetItemIDbyGUID("9b69d85e-2c93-4d7c-896b-155cb3eeb9a8"))

        For i = 0 To tblFlagsQuery.RowCount - 1
            Dim key As String = tblFlagsQuery.GetValue(i, "Dimension_PictureName")
            Dim value As String = tblFlagsQuery.GetValue(i, "Caption_Caption" & currentLanguage)
            If Not flagsToDisplayLong.ContainsKey(key) Then
                flagsToDisplayLong.Add(key, value)
            End If
        Next


        ' Same lookup for priorities, built from a second dimension set and read the same way.
        Dim prioritiesToDisplayLong As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim tblPrioritiesQuery = Portal.CurrentInstance.GetTable("SELECT Dimension_ID, Dimension_PictureName, Caption_Caption" & currentLanguage &
                                    " FROM terpDimensions" &
                                    " JOIN terpCaptions ON Dimension_ID = Caption_ID" &
                                    " WHERE Dimension_BOID = " &
                                    Portal.CurrentInstance.GetItemIDbyGUID("1a0c591f-1cdf-4543-a4d4-601d26dadc36"))

        For i = 0 To tblPrioritiesQuery.RowCount - 1
            Dim key As String = tblPrioritiesQuery.GetValue(i, "Dimension_PictureName")
            Dim value As String = tblPrioritiesQuery.GetValue(i, "Caption_Caption" & currentLanguage)
            If Not prioritiesToDisplayLong.ContainsKey(key) Then
                prioritiesToDisplayLong.Add(key, value)
            End If
        Next

        ' The temp directory may not exist yet, and creating it first keeps the FileStream from
        ' failing; FileMode.Create overwrites any file of the same name.
        If Not System.IO.Directory.Exists(portal.TempPath) Then System.IO.Directory.CreateDirectory(portal.TempPath)
        Using fs As New System.IO.FileStream(portal.TempPath & FileName, IO.FileMode.Create)
            Using sw As New System.IO.StreamWriter(fs, System.Text.Encoding.Unicode)
                'The 'group column value' is the value of the row hierarchical header (in the treegrid) which are located BEFORE the group column ordered by rank. We print this value before any displayed 'column' value of the column subset.
                Dim GroupedColumnsCount As Integer = GroupedColumns.Count 'We need to save that value since it would be modified while we run through all groupedcolumns columns (which can then be hierarchical or not, depending on grid type)
                ' These three lists run in parallel, with one entry per output column in
                ' group-then-data order.
                Dim ColumnSize As New List(Of Integer)
                Dim ColumnHeading As New List(Of String)
                Dim FieldNamesList As New List(Of String)
                'We run through the available 'grouped columns' (that is to describe the rows, whether hierarchical or not).
                For Each col As TGHeaders.TGHeader In GroupedColumns.Cast(Of TGHeaders.TGHeader).Union(Columns.Cast(Of TGHeaders.TGHeader))
                    ColumnHeading.Add(col.Caption) 'For both group columns and columns.
                    FieldNamesList.Add(col.FieldName)
                    'We define the size of the column as usual (the size of group columns is most of the time = 1
                    If col.m_DataType = DataTypeEnum.tBoolean OrElse Not col.Translation = "" Then
                        ColumnSize.Add(2)
                    Else
                        ColumnSize.Add(1)
                    End If
                Next

                sw.WriteLine(Join(ColumnHeading.ToArray, vbTab))
                ' When this registry flag is set, a second header line with the underlying field
                ' names follows the captions, and Export later bolds the row at c.RowIndex + 1.
                If portal.RegistryEntryBoolean("fb1e9b04-e65a-417a-afea-e983d6657752") Then
                    sw.WriteLine(Join(FieldNamesList.ToArray, vbTab))
                End If

                'Will hold the datatype of each column.
                Datatypes = ColumnSize.ToArray

                Dim Node As Integer = 0
                ' Nothing is written past the headers when the table is missing or empty, or when
                ' the root node has no children; Datatypes is already set by then, so the import
                ' still gets its codes.
                If table Is Nothing OrElse table.RowCount <= 0 OrElse RowNodes(0).ChildCount <= 0 Then Exit Sub
                ' Traversal starts at the first child of root node 0 and ends when NextHierarchal
                ' yields 0 or less.
                Node = RowNodes(0).Children(0)

                While Node > 0
                    ' When not restricted to selected rows, every node is written. Otherwise a
                    ' data row is written only if its table row is selected, and a group row only
                    ' if at least one child's row is selected.
                    Dim Export As Boolean = Not ExportOnlySelectedRows

                    'We post values for the maximum number of group columns + the 'columns' (not group columns) which constitute the column subset).
                    Dim Values(Columns.Count + GroupedColumnsCount - 1) As String

                    'If the treegrid is of type filter table we can actually compute the content of the fist grouped column:
                    If treeGrid.Style = TreeGrid.StyleTypes.Hierarchical OrElse RowNodes(Node).Key = "" Then
                        ' Data rows are nodes in a hierarchical grid or nodes with an empty Key.
                        ' Only the data columns are filled for them, at offsets after the group
                        ' columns, and the group cells stay empty.
                        Dim Row As Integer = RowNodes(Node).DataLink
                        Export = Export OrElse table.Rows(Row).Selected

                        For c = 0 To Columns.Count - 1
                            Dim col As TGHeaders.TGHeader = Columns(c)

                            Dim v As String = ""
                            ' True/false picture columns are written as 1 or 0, judged by the
                            ' grid's truth test for the table column's datatype.
                            If col.m_PictureBehaviour = TreeGrid.PictureBehaviour.TrueFalse Then
                                Dim o As Object = table.GetValue(Row, col.m_FieldIndex)
                                If IsValueTrue(table.Columns.Column(col.m_FieldIndex).DataType, o) Then
                                    v = "1"
                                Else
                                    v = "0"
                                End If
                            Else
                                'We want to display the local value rather than the db value
                                If Not IsNothing(RowNodes(Node).LocalValue) AndAlso RowNodes(Node).LocalValue.ContainsKey(col.m_FieldIndex) Then
                                    ' A value held locally on the node, keyed by field index,
                                    ' takes precedence over the table value.
                                    v = GetFormattedText(RowNodes(Node).LocalValue(col.m_FieldIndex), col.ValueFormat)
                                Else
                                    v = GetFormattedText(table.GetValue(Row, col.m_FieldIndex), col.ValueFormat)
                                End If

                                'Flags and priorities case : usually ValueFormat has the not-postfix column and a postfix is postfixed with "Postfix." ...but for Flags and priorities, the postfix always gets hidden
                                If col.PostfixColumn Is Nothing Then
                                    ' For flag and priority columns without a postfix column, the
                                    ' formatted value is replaced with the caption from the
                                    ' lookups above; a value with no match stays unchanged.
                                    If col.FieldName.EndsWith("Flag_Dimension_ID") Then
                                        If flagsToDisplayLong.ContainsKey(v) Then
                                            v = flagsToDisplayLong(v)
                                        End If
                                    Else
                                        If col.FieldName.EndsWith("Priority_Dimension_ID") Then
                                            If prioritiesToDisplayLong.ContainsKey(v) Then
                                                v = prioritiesToDisplayLong(v)
                                            End If
                                        End If
                                    End If
                                Else
                                    ' With a postfix column, its formatted value is appended after
                                    ' a space, so v = "12" and postfix "kg" give "12 kg". An empty
                                    ' postfix leaves v as is, and an empty v gets no leading
                                    ' space.
                                    Dim postfixValue = GetFormattedText(table.GetValue(Row, col.PostfixColumn.m_FieldIndex), col.PostfixColumn.ValueFormat)
                                    If postfixValue <> "" Then
                                        If v <> "" Then v = v & " "
                                        v = v & postfixValue
                                    End If
                                End If
                            End If
                            ' Data column c lands at index GroupedColumnsCount + c, so with 2
                            ' group columns, data column 0 is written to Values(2).
                            Values(GroupedColumnsCount + c) = ReplaceText(v)
                        Next
                    Else
                        ' For group rows, the node's level minus one selects the single group cell
                        ' to fill, so a level-1 node writes Values(0) and leaves every other field
                        ' empty.
                        Dim Level As Integer = RowNodes(Node).Level - 1
                        Export = Export OrElse RowNodes(Node).Children.Any(Function(x)
                                                                                 ' Child index 0 is the root and is skipped, and a
                                                                                 ' missing table row counts as not selected.
                                                                                 If x = 0 Then Return False
                                                                                 Dim childRow As Row = table.Rows(RowNodes(x).DataLink)
                                                                                 If childRow Is Nothing Then Return False
                                                                                 Return childRow.Selected
                                                                             End Function)
                        If RowNodes(Node).SortKey Is Nothing Then
                            ' A group without a sort key is labelled with the translated caption
                            ' for "(none)".
                            Values(Level) = portal.Translation.GetFieldCurrentCaption("(none)", Nothing)
                        Else
                            ' The group header at the same level decides whether the sort key is
                            ' written as 1/0 or as formatted text.
                            If rowGCHeaders.Item(Level).m_PictureBehaviour = TreeGrid.PictureBehaviour.TrueFalse Then
                                If IsValueTrue(DataTypeEnum.tBoolean, RowNodes(Node).SortKey) Then
                                    Values(Level) = ReplaceText("1")
                                Else
                                    Values(Level) = ReplaceText("0")
                                End If
                            Else
                                Dim t As String = GetFormattedText(RowNodes(Node).SortKey, rowGCHeaders.Item(Level).ValueFormat)
                                Values(Level) = ReplaceText(t)
                            End If
                        End If
                    End If

                    ' Each line holds exactly Columns.Count + GroupedColumnsCount fields, and Join
                    ' writes unfilled entries as empty fields.
                    If Export Then sw.WriteLine(Join(Values, vbTab))
                    Node = RowNodes(Node).NextHierarchal(False)
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Releases the sheet wrappers first, then the workbook. Release=True is used after the
    ''' workbook has been shown; on failure Release=False, and the workbook is closed with False
    ''' passed to Close.
    ''' </summary>
    Private Sub CloseExcel(ByVal Release As Boolean, ByVal xlWB As Workbook, Optional ByVal xlTableSheet As Workbook.Sheet = Nothing, Optional ByVal xlOlapSheet As Workbook.Sheet = Nothing)
        If xlTableSheet IsNot Nothing Then
            xlTableSheet.Release()
            xlTableSheet = Nothing
        End If

        If xlOlapSheet IsNot Nothing Then
            xlOlapSheet.Release()
            xlOlapSheet = Nothing
        End If

        If xlWB IsNot Nothing Then
            If Release Then
                xlWB.Release()
            Else
                xlWB.Close(False)
            End If
            xlWB = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Keeps columns with no picture behaviour or a true/false one, plus picture columns whose
    ''' field is a flag or priority dimension ID, and drops all other picture columns. Order is
    ''' preserved, which the file writer and the column formatter rely on.
    ''' </summary>
    Private Function ExcelExportGetColumns(ByVal Columns As TGHeaders) As ArrayList
        Dim arr As New ArrayList
        For i As Integer = 0 To Columns.Count - 1
            Dim col As TGHeaders.TGHeader = Columns(i)
            If col.m_PictureBehaviour = TreeGrid.PictureBehaviour.none OrElse col.m_PictureBehaviour = TreeGrid.PictureBehaviour.TrueFalse Then
                arr.Add(col)
            Else
                If col.FieldName.EndsWith("Priority_Dimension_ID") OrElse col.FieldName.EndsWith("Flag_Dimension_ID") Then
                    arr.Add(col)
                End If
            End If
        Next
        Return arr
    End Function

    ''' <summary>
    ''' Formats one sheet column per header, starting at StartColumn and moving right, so the list
    ''' must be in the order the file was written.
    ''' </summary>
    Private Sub ExcelExportFormatColumns(ByVal xlSheet As Workbook.Sheet, ByVal Columns As ArrayList, ByVal StartColumn As Integer)
        If Columns Is Nothing Then Exit Sub
        Dim xlCol As Integer = StartColumn

        For i As Integer = 0 To Columns.Count - 1
            Dim l As TGHeaders.TGHeader = Columns.Item(i)

            Dim dt As DataTypeEnum = l.m_DataType

            ' If the table has a column under the header's translated name, that column's datatype
            ' is used when the sort-as setting is normal or equals it; otherwise the header's own
            ' datatype is kept.
            If table.Columns(l.m_TranslatedName) Then
                Dim c As Column = table.Columns.Column(l.m_TranslatedName)
                If l.m_SortAsDatatype = SortAsDataTypes.asNormal OrElse l.m_SortAsDatatype = c.DataType Then
                    dt = c.DataType
                End If
            End If

            xlSheet.FormatColumn(xlCol, dt, l.m_Alignment)
            xlCol = xlCol + 1
        Next
    End Sub

    Protected Function GetFormattedText(ByVal s As Object, ByVal ValueFormat As String) As String
        ' Formatting goes through the grid with -1 and False as fixed extra arguments, so exported
        ' text uses the grid's own formatting rules.
        Return treeGrid.GetFormattedText(s, ValueFormat, -1, False)
    End Function

    Protected Function IsValueTrue(ByVal DataType As DataTypeEnum, ByVal Value As Object) As Boolean
        Return treeGrid.IsValueTrue(DataType, Value)
    End Function
#End Region

#End Region

#Region "Variables and Constructors"

    ''' <summary>
    ''' Captured once by the constructor and read by every export helper; table is the grid's inner
    ''' table as of construction.
    ''' </summary>
    Protected treeGrid As TreeGrid
    Private ReadOnly portal As Portal
    Private columnHeaders As TGHeaders
    Private rowGCHeaders As TGHeaders
    Private rowNodes As TGNodes
    Private table As Table
    ''' <summary>
    ''' When True, only selected rows, and groups that contain a selected child row, are written to
    ''' the file.
    ''' </summary>
    Public Property ExportOnlySelectedRows As Boolean Implements IExcelExporter.ExportOnlySelectedRows

    Friend Sub New(ByVal portal As Portal, ByVal ColumnHeaders As TGHeaders, ByVal RowGCHeaders As TGHeaders, ByVal RowNodes As TGNodes, treeGrid As TreeGrid)
        Me.portal = portal
        Me.treeGrid = treeGrid
        table = treeGrid.InnerTable
        Me.columnHeaders = ColumnHeaders
        Me.rowGCHeaders = RowGCHeaders
        Me.rowNodes = RowNodes
    End Sub

#End Region

#Region "Public Methods"

    Public Sub Export() Implements IExcelExporter.Export

        ' Stops with a cancellation exception before any file or workbook is created when Excel is
        ' not installed.
        If Not OfficeIntegration.Excel.Application.ExcelInstalled Then Throw New BW2CancelledException(Utilities.GetApplicationNotInstalledCaption(Me.portal, "Excel"), Nothing)

        ' A template next to the executable is used when present; otherwise the empty path selects
        ' a blank workbook below.
        Dim spTemplateFile As String = portal.Application.StartupPath & "\GridPrintTemplate.xlt"
        If Not System.IO.File.Exists(spTemplateFile) Then spTemplateFile = ""

        Dim xlWB As Workbook

        Dim xlTableSheet As Workbook.Sheet

        ' A new GUID gives the temp file a unique name within the temp path.
        Dim ExcelDataFile As String = Guid.NewGuid.ToString & ".csv"

        Dim Datatypes() As Integer

        Try
            ' Export the data to a CSV file
            Dim ColumnHeadings As ArrayList = ExcelExportGetColumns(columnHeaders)
            Dim RowGroupsHeaders As ArrayList = ExcelExportGetColumns(rowGCHeaders)
            ' Datatypes is filled by the writer and later handed to ImportCSVData; group headers
            ' precede data headers here, as they do in the formatting step.
            ExcelExportWriteCSVFile(ExcelDataFile, RowGroupsHeaders, ColumnHeadings, Datatypes)

            ' Now open the Excel sheet and add that file at the current cell location
            If spTemplateFile = "" Then
                xlWB = New Workbook(Portal)
            Else
                xlWB = New Workbook(Portal, spTemplateFile)
            End If

            ' The sheet containing the [{TABLE}] marker receives the data; if no sheet has one,
            ' the first sheet is used.
            Dim sheetIndex = xlWB.FindSheetIndex("[{TABLE}]")
            If sheetIndex > 0 Then
                xlTableSheet = xlWB.GetSheet(sheetIndex)
            Else
                xlTableSheet = xlWB.GetSheet(1)
            End If

            Dim ptr As Workbook.Sheet.Range = xlTableSheet.Find("[{TABLE}]")

            Dim c As Workbook.Sheet.Cell
            ' Data is imported at the marker cell, or at row 1, column 1 when no non-empty marker
            ' is found.
            If ptr Is Nothing OrElse ptr.Cell.IsEmpty Then
                c.RowIndex = 1
                c.ColumnIndex = 1
            Else
                c = ptr.Cell
            End If

            'Imports the CSV file in Excel.
            xlWB.ImportCSVData(xlTableSheet, ExcelDataFile, c.RowIndex, c.ColumnIndex, Datatypes)

            'Key = "BW2ExcelTableSheetName"
            xlTableSheet.Name = portal.Translation.GetFieldCurrentCaption("BW2ExcelTableSheetName", Nothing)

            'Set the context char for CYRIVO rich text
            xlTableSheet.ReplaceText("[{||||}]", vbLf)
            ' Together with the line above, turns the markers written by ReplaceText back into
            ' line feeds and tabs inside the cells.
            xlTableSheet.ReplaceText("[{||--}]", vbTab)

            ' The field-name row sits one row below the caption row at the import position.
            If portal.RegistryEntryBoolean("fb1e9b04-e65a-417a-afea-e983d6657752") Then
                'Bold the rank name.
                xlTableSheet.FormatHeaderRow(c.RowIndex + 1)
            End If

            'Align data at top of cell (ie. for fields with much text)
            xlTableSheet.RowsVerticalAlignment = Workbook.VerticalAlignment.Top


            'Format the columns width and data alignment.
            RowGroupsHeaders.AddRange(ColumnHeadings)
            ' Appending the data headers after the group headers reproduces the file's column
            ' order, so each format lands on the matching sheet column.
            ExcelExportFormatColumns(xlTableSheet, RowGroupsHeaders, c.ColumnIndex)

            xlTableSheet.SelectCell(1, 1)
            xlWB.Application.Show()

            ' On success the wrappers are released after Excel has been shown.
            CloseExcel(True, xlWB, xlTableSheet)

        Catch ex As Exception

            ' On any failure the workbook is closed and the original exception is rethrown
            ' unchanged.
            CloseExcel(False, xlWB, xlTableSheet)
            Throw
        Finally
            ' Errors while deleting the temp file are swallowed, so they cannot replace the
            ' export's own result or exception.
            Try
                'Delete Temp file.
                FileFunctions.DeleteFile(portal.TempPath & ExcelDataFile)
            Catch : End Try
        End Try
    End Sub

#End Region

End Class
