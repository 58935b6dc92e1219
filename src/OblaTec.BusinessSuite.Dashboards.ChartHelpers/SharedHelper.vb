Imports OblaTec.BusinessSuite.Dashboards
Imports OblaTec.BusinessSuite.Dashboards.Dashboards
Imports System.Windows.Forms

Public Class SharedHelper

    Public Const c_strDefaultSqlQuery As String = "SELECT 'X_axis', 'Y_axis'"

    ''' <summary>
    ''' To print the dataset.
    ''' </summary>
    ''' <param name="ds">The dataset to be formatted.</param>
    ''' <returns>dataset as string</returns>
    ''' <remarks>Only used for debugging.</remarks>
    Friend Shared Function GetDataSetAsString(ByVal ds As DataSet) As String

        ' Built by repeated concatenation, which grows quadratically on large tables. This is
        ' acceptable only for debug output.
        Dim l_strDataSet As String = ""

        If Not ds Is Nothing Then
            l_strDataSet = "tables in Dataset [" & ds.DataSetName & "]:" & vbNewLine

            For Each dt As DataTable In ds.Tables
                l_strDataSet &= "Table [" & dt.TableName & "]:" & vbNewLine

                ' Add the headers
                For Each colCaption As DataColumn In dt.Columns
                    l_strDataSet &= colCaption.ColumnName & vbTab
                Next

                l_strDataSet &= vbNewLine & "---------------------------------------" & vbNewLine

                ' Add the data
                For Each dr As DataRow In dt.Rows
                    For i As Integer = 0 To dt.Columns.Count - 1
                        ' DBNull values print as empty text, so null cells show as a bare tab.
                        l_strDataSet &= dr(i).ToString & vbTab
                    Next
                    l_strDataSet &= vbNewLine
                Next
            Next

            Return l_strDataSet

        Else
            ' A Nothing dataset returns this fixed text, not an empty string.
            Return "PrintDataSet(): Error occured."
        End If

    End Function

    '''<summary>
    ''' Delete a specific shape type in given worksheet
    ''' </summary>
    ''' <param name="i_workSheet">workSheet instance.</param>
    ''' <param name="i_shapeType">To be deleted shape type.</param>
    ''' <param name="i_shapeName">To be deleted shape name. Provide only to delete a specific shape, Default is empty string and all shapes of specific type will be deleted.</param>
    ''' <returns>deleted shape count</returns>
    Public Shared Function DeleteShapes(ByVal i_workSheet As SpreadsheetGear.IWorksheet,
                                        ByVal i_shapeType As SpreadsheetGear.Shapes.ShapeType,
                                        Optional ByVal i_shapeName As String = "") As Integer

        Dim l_intDeletedShapeCount As Integer = 0

        For Each l_shape As SpreadsheetGear.Shapes.IShape In i_workSheet.Shapes

            If l_shape.Type = i_shapeType Then

                ' Delete all shapes of that type
                If i_shapeName = "" Then
                    l_intDeletedShapeCount += 1
                    l_shape.Delete()
                Else
                    ' delete only the shape with specified name.
                    If l_shape.Name = i_shapeName Then
                        l_intDeletedShapeCount += 1
                        l_shape.Delete()
                    End If
                End If

            End If

        Next

        Return l_intDeletedShapeCount

    End Function

    Public Shared Sub ShowChartTitle(ByVal i_chartTitle As String,
                                     ByVal i_chart As SpreadsheetGear.Charts.IChart)

        ' An empty title leaves the chart unchanged and does not remove an existing title.
        If i_chartTitle <> "" AndAlso Not i_chart Is Nothing Then
            With i_chart
                .HasTitle = True
                ' Makes the layout reserve space for the title so it does not overlap the
                ' plot.
                .ChartTitle.IncludeInLayout = True
                .ChartTitle.Text = i_chartTitle
            End With
        End If

    End Sub

    Public Shared Function SetChartType(ByVal i_chartType As SpreadsheetGear.Charts.ChartType,
                                        ByVal i_chart As SpreadsheetGear.Charts.IChart) As Boolean

        ' When the type is 0 or the chart is Nothing, the function falls through without a
        ' Return and so yields False.
        If i_chartType <> 0 AndAlso Not i_chart Is Nothing Then

            Try
                i_chart.ChartType = i_chartType
                Return True
            Catch
                Return False
            End Try

        End If
    End Function

    Public Shared Function getChartTypeFromSelectedIndex(ByVal i_selectedindex As Integer) As SpreadsheetGear.Charts.ChartType
        ' No range check: any integer becomes a ChartType value, defined or not. List indexes
        ' must follow the enum's numeric values.
        Return System.Enum.ToObject(GetType(SpreadsheetGear.Charts.ChartType), i_selectedindex)
    End Function

    Public Shared Function SetTypeOfChartsInWorkSheet(ByVal i_workSheet As SpreadsheetGear.IWorksheet,
                                                      ByVal i_ChartType As SpreadsheetGear.Charts.ChartType) As Integer

        Dim l_strChartTypeSet As String = "Chart-type set to [" + i_ChartType.ToString + "] for the following charts in worksheet [" & i_workSheet.Name & "]:" & vbNewLine

        Dim l_intChartCounter As Integer = 0

        Dim l_shape As SpreadsheetGear.Shapes.IShape


        For Each l_shape In i_workSheet.Shapes

            ' Only chart shapes are changed. A chart that rejects the type is skipped and not
            ' counted, and the loop goes on.
            If l_shape.Type = SpreadsheetGear.Shapes.ShapeType.Chart Then

                If SharedHelper.SetChartType(i_ChartType, l_shape.Chart) = True Then
                    l_strChartTypeSet &= (l_shape.Chart.ChartType.ToString()) + vbNewLine

                    l_intChartCounter += 1

                End If

            End If

        Next

        Return l_intChartCounter

    End Function

    Friend Shared Function WorksheetExists(ByVal i_worksheet As SpreadsheetGear.IWorksheet,
                                           ByVal i_worksheetName As String) As Boolean

        If Not i_worksheet Is Nothing Then

            ' Searches every sheet of the workbook that owns the given sheet. The argument
            ' only serves to reach that workbook.
            For Each l_workSheet As SpreadsheetGear.IWorksheet In i_worksheet.Workbook.Worksheets
                If l_workSheet.Name = i_worksheetName Then
                    Return True
                End If
            Next

        End If

    End Function

    ''' <summary>
    ''' Sets the chart to "Lock-mode" or not.
    ''' </summary>
    ''' <param name="i_workBookView">the workbookview to set the lock-mode on.</param>
    ''' <param name="i_bEnabled">Enable or disable the "lock"</param>
    ''' <returns>True on success else false.</returns>
    Friend Shared Function SetChartUserOptionsForWorkBookView(ByVal i_workBookView As SpreadsheetGear.Windows.Forms.WorkbookView,
                                                              ByVal i_bEnabled As Boolean) As Boolean

        If i_workBookView Is Nothing Then Return False

        i_workBookView.GetLock()

        Try
            i_workBookView.Enabled = i_bEnabled
            ' The context menu is only cleared when disabling. Enabling again does not restore
            ' it.
            If i_bEnabled = False Then
                i_workBookView.ContextMenuStrip = Nothing
            End If

            'Block this functionality
            i_workBookView.AllowChartExplorer = i_bEnabled
            i_workBookView.AllowEditCommands = i_bEnabled
            i_workBookView.AllowRangeExplorer = i_bEnabled
            i_workBookView.AllowShapeExplorer = i_bEnabled
            i_workBookView.AllowWorkbookDesigner = i_bEnabled
            i_workBookView.AllowWorkbookExplorer = i_bEnabled

        Finally

            i_workBookView.ReleaseLock()

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Sets the chart to "Lock-mode" or not.
    ''' </summary>
    ''' <param name="i_workBookView">the workbookview to set the lock-mode on.</param>
    ''' <param name="i_bEnabled">Enable or disable the "lock"</param>
    ''' <returns>True on success else false.</returns>
    Friend Shared Function SetChartUserOptionsForWorkBook(ByVal i_workBookView As SpreadsheetGear.Windows.Forms.WorkbookView,
                                                          ByVal i_bEnabled As Boolean) As Boolean

        If i_workBookView Is Nothing Then Return False

        i_workBookView.GetLock()

        ' There is no Catch, so an exception here reaches the caller after the lock is
        ' released. Otherwise the result is always True.
        Try

            ' Block this functionality
            i_workBookView.ActiveWorkbook.WindowInfo.DisplayWorkbookTabs = i_bEnabled
            i_workBookView.ActiveWorkbook.WindowInfo.DisplayHorizontalScrollBar = i_bEnabled
            i_workBookView.ActiveWorkbook.WindowInfo.DisplayVerticalScrollBar = i_bEnabled


        Finally

            i_workBookView.ReleaseLock()

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Sets the chart to "Lock-mode" or not.
    ''' </summary>
    ''' <param name="i_workBookView">the workbookview to set the lock-mode on.</param>
    ''' <param name="i_bEnabled">Enable or disable the "lock"</param>
    ''' <returns>True on success else false.</returns>
    Friend Shared Function SetChartUserOptionsForWorksheet(ByVal i_workBookView As SpreadsheetGear.Windows.Forms.WorkbookView,
                                                           ByVal i_bEnabled As Boolean) As Boolean

        If i_workBookView Is Nothing Then Return False

        i_workBookView.GetLock()

        Try
            ' Inverted on purpose: enabling the view unprotects the sheet contents, and
            ' disabling protects them.
            i_workBookView.ActiveWorksheet.ProtectContents = Not i_bEnabled
            i_workBookView.ActiveWorksheet.WindowInfo.DisplayHeadings = i_bEnabled
            i_workBookView.ActiveWorksheet.WindowInfo.DisplayGridlines = i_bEnabled
        Catch
            Return False
        Finally
            i_workBookView.ReleaseLock()
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Sets the chart to "Lock-mode" or not.
    ''' </summary>
    ''' <param name="i_workBookView">the workbookview to set the lock-mode on.</param>
    ''' <param name="i_bEnabled">Enable or disable the "lock"</param>
    ''' <returns>True on success else false.</returns>
    Friend Shared Function SetChartUserOptions(ByVal i_workBookView As SpreadsheetGear.Windows.Forms.WorkbookView,
                                               ByVal i_bEnabled As Boolean) As Boolean

        ' No Nothing check here, unlike the three helpers, so a Nothing view throws at
        ' GetLock. The helpers take and release the lock again while it is held here.
        i_workBookView.GetLock()

        Try

            ' Steps run in order and stop at the first False. Settings from earlier steps stay
            ' applied, and the Finally still releases the lock.
            If SharedHelper.SetChartUserOptionsForWorkBookView(i_workBookView, i_bEnabled) = False Then Return False
            If SharedHelper.SetChartUserOptionsForWorkBook(i_workBookView, i_bEnabled) = False Then Return False
            If SharedHelper.SetChartUserOptionsForWorksheet(i_workBookView, i_bEnabled) = False Then Return False

        Finally
            i_workBookView.ReleaseLock()

        End Try

        Return True

    End Function

    Friend Shared Function GetFormControl(ByVal i_form As Form, ByVal i_ControlName As String) As Windows.Forms.Control

        Dim l_Control As Control = Nothing

        If Not i_form Is Nothing Then

            ' Only direct children of the form are searched. Controls inside panels or group
            ' boxes are not found. The first match wins, and Nothing comes back when none
            ' matches.
            For Each l_formControl As Control In i_form.Controls
                If l_formControl.Name = i_ControlName Then
                    l_Control = l_formControl
                    Exit For
                End If
            Next
        Else
            Return Nothing
        End If

        Return l_Control

    End Function


End Class
