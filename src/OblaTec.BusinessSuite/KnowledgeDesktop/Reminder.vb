' Shows the overdue reminder activities in the "TGReminders" tree grid and lets the user dismiss,
' snooze or open the listed activities. OnCreate adds a runtime snooze-minutes property with a
' fixed list of choices. SetRiminderTable keeps the grid's inner table in step with a source
' table, keeping only rows flagged as overdue. The button handlers open the chosen activities for
' writing and then save them. They clear the reminder date or snooze the activity, and close the
' window once no other rows remain.
Namespace KnowledgeDesktop
Public Class Reminder

    Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

    Protected Overrides Sub OnCreate()
        Dim Prop As OblaTec.BW2Browser.BusinessObjects.BusinessProperty = Properties.Add("Runtime_SnoozeMinutes", OblaTec.BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
        ' Choices are in minutes, from 5 minutes to two weeks: 24 * 60 = 1440 is one day, 7 * 24 *
        ' 60 = 10080 is one week and 2 * 7 * 24 * 60 = 20160 is two weeks.
        Dim Items() As Integer = {5, 10, 15, 20, 30, 45, 60, 120, 180, 24 * 60, 48 * 60, 7 * 24 * 60, 2 * 7 * 24 * 60}
        Dim List As New OblaTec.BW2Browser.Tools.ListItems(False)
		' The helper gets the form, the empty list and the minute values, and the filled list
		' becomes the property's choice list.
		Common.DateTimeFunctions.AddMinutesToListItems(Me, List, Items)
        Prop.ListItems = List
        ' The default of 5 matches the first entry of the list.
        Prop.Value = 5
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)
        ' Only clicks made while a grid row is selected are handled. This applies to
        ' ButtonDismissAll too, even though it acts on every row.
        If e.Name = "Click" AndAlso CType(Host.Control("TGReminders"), OblaTec.BW2Browser.Controls.TreeGrid).SelectedItemID <> 0 Then
            ' The row count is taken before any save, so it reflects the rows shown when the
            ' button was pressed.
            Dim OpenedCount As Integer = CType(Host.Control("TGReminders"), OblaTec.BW2Browser.Controls.TreeGrid).InnerTable.RowCount
            Select Case sender.Name
                Case "ButtonDismiss"
                    Dim DismissedBOIDs() As Long = Nothing
                    ' GetSelectedIDs also fills the object IDs, which are passed on to OpenItems
                    ' with the IDs.
                    Dim IDs() As Long = CType(Host.Control("TGReminders"), OblaTec.BW2Browser.Controls.TreeGrid).GetSelectedIDs(DismissedBOIDs)
                    Dim Items() As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Portal.OpenItems(IDs, DismissedBOIDs, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite, Application.ProgressBarProvider)
                    Dim i As Integer
                    For i = 0 To Items.GetUpperBound(0)
                        Items(i).Properties("Activity_DateReminder").Value = Nothing
                    Next
                    Portal.SaveAndCloseItems(Items, Application.ProgressBarProvider)
                    ' With 3 rows shown and 1 dismissed, 3 > 1 and the window stays open. With all
                    ' 3 selected, 3 > 3 is false and the window closes.
                    If OpenedCount > IDs.Length Then
                        'reminder is refreshed after property change
                        Exit Sub
                    End If
                    Close()
                Case "ButtonDismissAll"
                    ' IDs and business object IDs from every grid row are collected into two
                    ' parallel lists, so index i in both refers to the same row.
                    Dim lstItemIDs As New List(Of Long)
                    Dim lstBOIDs As New List(Of Long)
                    With CType(Host.Control("TGReminders"), OblaTec.BW2Browser.Controls.TreeGrid)
                        For i As Integer = 0 To .InnerTable.RowCount - 1
                            lstItemIDs.Add(CLng(.InnerTable.GetValue(i, "Activity_ID")))
                            lstBOIDs.Add(CLng(.InnerTable.GetValue(i, "Activity_BOID")))
                        Next
                    End With

                    If lstItemIDs.Count > 0 Then
                        Using DBS As OblaTec.BW2Browser.Database.DBScript = Portal.CreateDBScript()
                            ' All dismissals are queued into one script, which runs in a single
                            ' transaction that is committed when Execute runs.
                            DBS.AddBeginTransaction()
                            DBS.AddCommitAllTransactionsOnExecute()
                            Dim Items() As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Portal.OpenItems(Nothing, lstItemIDs.ToArray(), lstBOIDs.ToArray(), OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite)
                            Try
                                For Each Item As OblaTec.BW2Browser.BusinessObjects.BusinessItem In Items
                                    Item.Properties("Activity_DateReminder").Value = Nothing
                                    ' The save is only queued in the script here; nothing reaches
                                    ' the database before DBS.Execute.
                                    Item.SaveAndCloseToDBScript(DBS, False)
                                Next
                            Finally
                                ' Items left open because a save threw are closed here. The
                                ' exception then propagates, so Execute is skipped and nothing is
                                ' written.
                                For Each Item As OblaTec.BW2Browser.BusinessObjects.BusinessItem In Items
                                    If Item.IsClosed = False Then Item.Close()
                                Next
                            End Try
                            DBS.Execute()
                        End Using
                    End If
                    Close()
                Case "ButtonSnooze"
                    Dim SnoozedBOIDs() As Long = Nothing
                    Dim IDs() As Long = CType(Host.Control("TGReminders"), OblaTec.BW2Browser.Controls.TreeGrid).GetSelectedIDs(SnoozedBOIDs)
                    Dim Items() As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Portal.OpenItems(IDs, SnoozedBOIDs, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite, Application.ProgressBarProvider)
                    For i As Integer = 0 To Items.GetUpperBound(0)
                        ' Each opened item must implement IReminderActivityItem, or the cast
                        ' throws. The snooze length comes from the runtime property chosen in the
                        ' form.
                        CType(Items(i), Nortavex.Business.CRM.Activity.IReminderActivityItem).Snooze(Properties("Runtime_SnoozeMinutes").ValueAsInt32)
                    Next
                    Portal.SaveAndCloseItems(Items, Application.ProgressBarProvider)
                    If OpenedCount > IDs.Length Then
                        'reminder is refreshed after snooze
                        Exit Sub
                    End If
                    Close()
                Case "ButtonOpen"
                    ' Opening is delegated to the grid's own toolbar command, so it acts on the
                    ' grid's current selection.
                    CType(Host.Control("TGReminders"), OblaTec.BW2Browser.Controls.TreeGrid).ToolBar.Item("OpenItem").Click()
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Merges source into the grid, adding or updating every overdue row and deleting every grid
    ''' row that is missing from source or no longer overdue. The grid is refreshed only if
    ''' something actually changed.
    ''' </summary>
    Friend Sub SetRiminderTable(ByVal source As OblaTec.BW2Browser.Tools.Table)
        Host.AllowHide = True
        Dim bTableChanged As Boolean = False
        Dim TG As OblaTec.BW2Browser.Controls.TreeGrid = CType(Host.Control("TGReminders"), OblaTec.BW2Browser.Controls.TreeGrid)
        Dim innerTable As OblaTec.BW2Browser.Tools.Table = TG.InnerTable
        Dim iReminderRowIndex As Integer
        Dim iRowIndex As Integer
        ' If the grid table has no columns yet, nothing is merged. Host.AllowHide has already been
        ' set at this point.
        If innerTable.Columns.Count = 0 Then Exit Sub
        ' Grid refreshes are suppressed during the row edits and re-enabled in Finally, even when
        ' an exception occurs.
        TG.IgnoreRefresh = True
        Try
            iReminderRowIndex = 0
            ' Fügt neue Zeilen hinzu
            For iRowIndex = 0 To source.RowCount - 1
                Dim iID As Long = CLng(source.GetValue(iRowIndex, "Activity_ID"))
                ' The ID is searched in the first column of the grid table; a negative index means
                ' the activity is not shown yet.
                iReminderRowIndex = innerTable.GetRowIndex(iID, 0)
                If CBool(source.GetValue(iRowIndex, "Runtime_IsReminderOverdue")) = True Then
                    If iReminderRowIndex < 0 Then
                        innerTable.Rows.Add(1)
                        iReminderRowIndex = innerTable.RowCount - 1
                    End If
                    ' Or is used rather than OrElse, so CopyRow still runs once the flag is
                    ' already True.
                    bTableChanged = bTableChanged Or CopyRow(source, iRowIndex, innerTable, iReminderRowIndex)
                End If
            Next
            ' löscht alle nicht mehr angezeigten Items
            iReminderRowIndex = 0
            ' A While loop is used because deleting shifts the later rows up. With rows A, B and C
            ' where B is no longer overdue, index 1 is deleted, C moves to index 1 and is checked
            ' next.
            Do While iReminderRowIndex < innerTable.RowCount
                Dim iID As Long = CLng(innerTable.GetValue(iReminderRowIndex, "Activity_ID"))
                iRowIndex = source.GetRowIndex(iID, 0)
                If iRowIndex >= 0 AndAlso CBool(source.GetValue(iRowIndex, "Runtime_IsReminderOverdue")) = True Then
                    iReminderRowIndex += 1
                Else
                    innerTable.DeleteRow(iReminderRowIndex)
                    bTableChanged = True
                End If
            Loop
            ' The window caption becomes the remaining row count followed by the localized text,
            ' for example "3 " plus that text.
            Host.CaptionKey = innerTable.RowCount & " " & GetCaptionByKey("BusinessObject_9dc8eb37-5aa9-494f-ac9b-da81208c1b0c")
        Finally
            TG.IgnoreRefresh = False
        End Try
        If bTableChanged = True Then
            ' The selection is read before RefreshDataLocal and restored afterwards, so a refresh
            ' does not lose what the user had selected.
            Dim SelectedIDs() As Long = TG.GetSelectedIDs
            TG.RefreshDataLocal()
            If SelectedIDs.Length <> 0 Then TG.SetSelection(SelectedIDs)
        End If

    End Sub

    ''' <summary>
    ''' Copies values by column position from source to target, writing only values that differ, and
    ''' reports whether any cell changed. The loop runs over source's columns, so target must have
    ''' at least as many columns in the same order. Object.Equals treats two Nothing values as equal
    ''' and compares boxed values by value.
    ''' </summary>
    Private Function CopyRow(ByVal source As OblaTec.BW2Browser.Tools.Table, ByVal sourceIndex As Integer, ByVal target As OblaTec.BW2Browser.Tools.Table, ByVal targetIndex As Integer)
        Dim bRowchanged As Boolean = False
        Dim iColumn As Integer
        For iColumn = 0 To source.Columns.Count - 1
            Dim SourceValue As Object = source.GetValue(sourceIndex, iColumn)
            Dim TargetValue As Object = target.GetValue(targetIndex, iColumn)
            If Object.Equals(SourceValue, TargetValue) = False Then
                bRowchanged = True
                target.SetValue(targetIndex, iColumn, SourceValue)
            End If
        Next
        Return bRowchanged
    End Function


End Class
End Namespace
