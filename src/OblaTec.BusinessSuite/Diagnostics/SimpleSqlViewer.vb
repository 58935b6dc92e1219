Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos

Namespace Diagnostics
	''' <summary>
	''' When the btnExecuteSql button is clicked, runs the SQL text held in Runtime_SqlQuery and
	''' writes the outcome into Runtime_Table. The outcome is either a fixed-width text grid of the
	''' result or a short status or error message. Both string properties are registered in
	''' OnCreate, so they must exist before any click is handled.
	''' </summary>
	Public Class SimpleSqlViewer
	  Inherits BusinessSuiteBase

    ''' <summary>
    ''' Every header and cell is cut or padded to exactly this many characters. For example, a
    ''' 30-character name keeps its first 25 characters, and a 4-character value gets 21 trailing
    ''' spaces.
    ''' </summary>
    Private Const ColumnWidth As Integer = 25
    
    Protected Overrides Sub OnCreate()
			MyBase.OnCreate()
			Properties.Add("Runtime_SqlQuery", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
			Properties.Add("Runtime_Table", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
		End Sub

		Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As BW2Browser.Forms.ControlEventArg)
			MyBase.OnControlEvent(sender, e)

			' The base handler has already run for every event; only a Click on this one button
			' runs the query.
			If sender.Name = "btnExecuteSql" AndAlso e.Name = "Click" Then
				Dim SQL As String = CType(Properties("Runtime_SqlQuery").Value, String)
				Dim result As String = String.Empty
        If Not String.IsNullOrEmpty(SQL) Then
            Try
                ' Any exception thrown while fetching or formatting is caught below, and its
                ' message becomes the result text.
                Dim table As Tools.Table = Portal.GetTableNoCacheUpdate(SQL)
                If Not table Is Nothing Then
                    If table.RowCount = 0 Then
                        result = "Table is empty"
                    Else
                        Dim builder As New System.Text.StringBuilder
                        For j As Integer = 0 To table.Columns.Count - 1
                            Dim columnName As String = table.Columns.Column(j).Name
                            If columnName.Length > ColumnWidth Then
                                columnName = columnName.Substring(0, ColumnWidth)
                            Else
                                columnName = columnName.PadRight(ColumnWidth, " ")
                            End If
                            ' Each cell is followed by two tabs and a pipe, so the header line and
                            ' the row lines share one layout.
                            builder.Append(columnName).Append(vbTab).Append(vbTab).Append("|")
                        Next

                        ' The upper bound is Math.Min(RowCount - 1, 99), so at most 100 rows are
                        ' printed. With 250 rows, i runs from 0 to 99; with 3 rows, i runs from 0
                        ' to 2.
                        For i As Integer = 0 To Math.Min(table.RowCount - 1, 99)
                            ' The line break comes before each row, so the header stays on the
                            ' first line and the text has no trailing newline.
                            builder.AppendLine()

                            For j As Integer = 0 To table.Columns.Count - 1
                                Dim value As String = String.Empty
                                ' A null cell becomes an empty string, which the padding below
                                ' turns into 25 spaces.
                                If Not table.GetValue(i, j) Is Nothing Then
                                    value = table.GetValue(i, j).ToString
                                End If
                                If value.Length > ColumnWidth Then
                                    value = value.Substring(0, ColumnWidth)
                                Else
                                    value = value.PadRight(ColumnWidth, " ")
                                End If
                                builder.Append(value).Append(vbTab).Append(vbTab).Append("|")
                            Next
                        Next
                        ' The note appears only when rows were dropped; exactly 100 rows prints no
                        ' note.
                        If table.RowCount > 100 Then
                            builder.AppendLine().AppendLine("Only the first 100 rows are shown")
                        End If
                        result = builder.ToString
                    End If
                Else
                    result = "Table is null"
                End If
            Catch ex As Exception
                result = ex.Message
            End Try
        Else
            result = "Command text is empty"
        End If

        ' This runs on every click, so a previous grid is always replaced, either by the new grid
        ' or by a message.
        Properties("Runtime_Table").Value = result
			End If
		End Sub

  End Class
End Namespace
