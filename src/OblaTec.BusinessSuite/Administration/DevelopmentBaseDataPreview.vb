' Filters the rows of the TGBusinessObjects grid after each data refresh. Only rows whose category
' is in an allowed list and whose flag columns are true remain. OnControlEvent catches
' AfterRefreshingData and calls HideData. HideData asks GetColumnsToCheck which columns to test
' and against what, and IsRowToHide applies those tests to each row. Matching rows are deleted
' from the grid's inner table, and the grid redraws from that table locally. Subclasses change the
' filter by overriding GetColumnsToCheck.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls

Namespace Administration

    Public Class DevelopmentBaseDataPreview

        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Guards against re-entry: RefreshDataLocal below can raise AfterRefreshingData again, and
        ''' without this flag the filter would recurse.
        ''' </summary>
        Protected m_IgnoreRefreshData As Boolean = False

        Protected Overrides Sub OnLayout()

            MyBase.OnLayout()

            For Each tg As TreeGrid In Host.GetControls().OfType(Of TreeGrid)()

                tg.SetAlternatingRowBrushColor(Color.Empty)

            Next

        End Sub

        Protected Overrides Sub OnControlEvent(sender As OblaTec.BW2Browser.Forms.Control, e As OblaTec.BW2Browser.Forms.ControlEventArg)

            MyBase.OnControlEvent(sender, e)

            If sender.Name = "TGBusinessObjects" Then

                If TypeOf (e) Is TreeGrid.AfterRefreshingData AndAlso Not (m_IgnoreRefreshData) Then

                    m_IgnoreRefreshData = True

                    Try

                        Dim tg As TreeGrid = CType(sender, TreeGrid)

                        If HideData(tg.InnerTable) Then

                            e.Handled = True
                            ' Marking the event handled and redrawing from the already trimmed
                            ' table shows the filtered rows without another load.
                            tg.RefreshDataLocal()

                        End If

                    Finally

                        ' Reset in Finally so a failing filter does not leave later refreshes
                        ' unfiltered.
                        m_IgnoreRefreshData = False

                    End Try

                End If

            End If

        End Sub

        ''' <summary>
        ''' Maps column index to either a Boolean, meaning hide rows whose value equals it, or a
        ''' comma-wrapped list of allowed strings. A column matching several patterns gets only the
        ''' first branch.
        ''' </summary>
        Protected Overridable Function GetColumnsToCheck(tb As OblaTec.BW2Browser.Tools.Table) As System.Collections.Hashtable

            Dim ret As New Hashtable
            For i As Integer = 0 To tb.Columns.Count - 1

                Dim col As OblaTec.BW2Browser.Tools.Column = tb.Columns.Column(i)

                If col.TranslateFormat <> "" AndAlso InStr(col.TranslateFormat, "Stream_Stream0_Category", CompareMethod.Text) > 0 Then

                    ret(col.Index) = ",BaseDataDevelopment,"

                ElseIf col.TranslateFormat <> "" AndAlso InStr(col.TranslateFormat, "Stream_Stream0_Type", CompareMethod.Text) > 0 Then

                    ret(col.Index) = False

                ElseIf col.TranslateFormat <> "" AndAlso InStr(col.TranslateFormat, "Stream_Active", CompareMethod.Text) > 0 Then

                    ret(col.Index) = False

                End If

            Next

            Return ret

        End Function

        Protected Overridable Function IsRowToHide(tb As OblaTec.BW2Browser.Tools.Table, RowIndex As Integer, ColumnsToCheck As System.Collections.Hashtable) As Boolean

            ' An empty map never hides anything.
            If ColumnsToCheck.Count <= 0 Then

                Return False

            End If

            Dim iter As IEnumerator = ColumnsToCheck.Keys.GetEnumerator
            Do While iter.MoveNext

                Dim colIndex As Integer = CInt(iter.Current)
                Dim val As Object = ColumnsToCheck.Item(iter.Current)

                If TypeOf (val) Is Boolean Then

                    If CBool(tb.GetValue(RowIndex, colIndex)) <> CBool(val) Then

                        Continue Do

                    End If

                    ' Reached only when the cell equals val, so a False entry hides rows whose
                    ' flag is false.
                    Return True

                Else

                    Dim stVal As String = CStr(tb.GetValue(RowIndex, colIndex))

                    ' Wrapping the cell in commas prevents partial hits. For example, "BaseData"
                    ' searches for ",BaseData," in ",BaseDataDevelopment," and finds nothing, so
                    ' the row is hidden, while "BaseDataDevelopment" is found at position 1 and
                    ' kept. Empty values are always hidden.
                    If stVal = "" OrElse InStr(CStr(val), "," & stVal & ",", CompareMethod.Text) <= 0 Then
                        Return True
                    End If

                End If

            Loop

            ' A row is hidden as soon as any single test fails, so the hashtable's key order does
            ' not change the result.
            Return False

        End Function

        ''' <summary>
        ''' Returns True only when rows were deleted. Otherwise it falls through to the default
        ''' False, and the caller then leaves the grid alone.
        ''' </summary>
        Protected Overridable Function HideData(tb As OblaTec.BW2Browser.Tools.Table) As Boolean

            Dim cols As Hashtable = GetColumnsToCheck(tb)
            If cols.Count <= 0 Then
                Return False
            End If

            ' A marker column added on demand, so the first pass can record decisions without
            ' changing row indices.
            If Not (tb.Columns.Exists("RuntimeHide")) Then
                tb.Columns.Add("RuntimeHide", BW2Global.DataTypeEnum.tBoolean)
            End If

            Dim found As Boolean = False

            For i As Integer = 0 To tb.RowCount - 1
                If IsRowToHide(tb, i, cols) Then
                    tb.SetValue(i, "RuntimeHide", 1)
                    found = True
                End If
            Next

            If found Then
                ' Deleting from the end backwards keeps the indices of rows not yet visited valid.
                For i As Integer = tb.RowCount - 1 To 0 Step -1
                    If CBool(tb.GetValue(i, "RuntimeHide")) Then
                        tb.DeleteRow(i)
                    End If
                Next

                Return True
            End If

        End Function

    End Class

End Namespace ' OblaTec.BusinessSuite.Administration
