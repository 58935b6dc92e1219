Imports System.IO
Imports System.Text.RegularExpressions
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Portal
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.SystemSolution
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls

Namespace ImportExport
    Public Class OverviewExport
        Inherits BusinessSuiteBase


        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()

            ' The menu item is created once here; OnLayout places it into the grid toolbar.
            Menus.Add("ExportToExcel", "ExportSelectedToExcel", "excelexport", "")

        End Sub

        ''' <summary>
        ''' Acts only when the form has a TGExportData control. A new toolbar cell is added, and the
        ''' ExportToExcel menu item is placed into that cell.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()

            Dim ctl As BW2Browser.Forms.Control = Host.Control("TGExportData")
            If Not ctl Is Nothing Then
                Dim MyTreeGrid As TreeGrid = CType(ctl, TreeGrid)
                Dim MytoolbarCellindex As Integer = MyTreeGrid.ToolBar.AddCell(True)
                MyTreeGrid.ToolBar.Add(Menus("ExportToExcel"), True, MytoolbarCellindex)
            End If

        End Sub

        ''' <summary>
        ''' Only left clicks on ExportToExcel do anything. Each selected row, found by its
        ''' Dimension_ID, holds a query in Dimension_CustomText01, which is trimmed, validated and
        ''' exported to Excel one row at a time.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClickInternal(sender As MenuItem, Button As MouseButtons)
            MyBase.OnMenuItemClickInternal(sender, Button)
            If Button = MouseButtons.Left Then
                Select Case sender.Key
                    Case "ExportToExcel"
                        Try
                            Dim MyTreeGrid = CType(Host.Control("TGExportData"), TreeGrid)
                            Dim MyIDs As Long() = MyTreeGrid.GetSelectedIDs()
                            For Counter As Integer = 0 To MyIDs.GetUpperBound(0)
                                Dim RowIndex = MyTreeGrid.InnerTable.GetRowIndex(MyIDs(Counter), "Dimension_ID")
                                ' A failure on one row is shown to the user with that row's medium
                                ' item text followed by the error, and the loop goes on to the
                                ' next row. Failures outside this per-row block are only logged.
                                Try
                                    Dim MyQueryInString As String = ValidateSQL(Trim(MyTreeGrid.InnerTable.GetValue(RowIndex, "Dimension_CustomText01")))
                                    ' ValidateSQL returns Nothing for text that does not start
                                    ' with select, and VB compares Nothing equal to an empty
                                    ' string, so such rows and empty cells are skipped without any
                                    ' message.
                                    If MyQueryInString <> "" Then
                                        Dim Export As New ExcelExport(Me, MyQueryInString)
                                        Export.Export()
                                    End If
                                Catch Ex As Exception
                                    Dim MyMessage = Portal.Cache.GetItemTextMedium(CLng(MyTreeGrid.InnerTable.GetValue(RowIndex, "Dimension_ID")))
                                    MyMessage &= vbNewLine & vbNewLine & Ex.Message
                                    Portal.Trace.UserTrace(New Exception(MyMessage), Me)
                                End Try

                            Next

                        Catch Ex As Exception
                            Portal.Trace.Log(Ex, Me)
                        End Try
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Accepts only text that starts with select in any case and contains none of the listed
        ''' keywords as a whole word. Because of \b, select updated_at from t passes, while select
        ''' 1; drop table t throws InvalidDataException with the InvalidSQLdeclaration caption.
        ''' </summary>
        Private Function ValidateSQL(SQL As String) As String
            If (SQL.StartsWith("select", StringComparison.InvariantCultureIgnoreCase) = True) Then
                If Regex.IsMatch(SQL, "\b(insert|update|delete|create|alter|drop|exec|execute|truncate|merge|grant|revoke|use|declare)\b", RegexOptions.IgnoreCase) Then
                    Throw New InvalidDataException(Me.GetCaptionByKey("InvalidSQLdeclaration"))
                Else
                    Return SQL
                End If

            End If

        End Function
    End Class
End Namespace
