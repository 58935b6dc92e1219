' Adds two grid actions to the Exchange connector troubleshooting form: resetting the failed sync
' counter of selected excluded activities, and deleting selected mappings after a confirmation.
' OnCreate registers the reset menu item. OnControlEvent attaches that item as the row context
' menu of TGExcludedActivities and routes the delete command of TGMappings.
' OnMenuItemClickInternal runs the reset on a left click. Both actions read the grid's selected
' IDs, run a single-statement transaction through a DB script, and refresh the grid.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools
Imports Nortavex

Namespace Administration

Public Class ExchangeConnectorTroubleshooting

    Inherits BusinessSuiteBase


#Region " BusinessItem Implementation "

    Protected Overrides Sub OnCreate()

        MyBase.OnCreate()

        Me.Menus.Add("ResetFailedCounter", "Reset failed counter", "containermovedown", "")

    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' DeleteMappings handles the delete command of TGMappings here, and e.Handled is set before
    ''' the base handler, which runs last, sees the event.
    ''' </summary>
    Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)

        If sender.Name = "TGExcludedActivities" Then

            If e.Name = "OnShowContextMenu" Then

                Dim menuBar As New MenuBar
                menuBar.Add(Me.Menus("ResetFailedCounter"))

                Dim treeGrid As TreeGrid = CType(sender, TreeGrid)
                treeGrid.RowContextMenu = menuBar
                e.Handled = True

            End If

        End If

        If sender.Name = "TGMappings" Then

            If e.Name = "MenuItem.DeleteItem" Then
                e.Handled = True
                DeleteMappings()
            End If

        End If

        MyBase.OnControlEvent(sender, e)

    End Sub

    Protected Overrides Sub OnMenuItemClickInternal(ByVal sender As MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)

        MyBase.OnMenuItemClickInternal(sender, Button)

        ' Only the left button triggers the action; the base handler has already run for any
        ' button.
        If Button = Windows.Forms.MouseButtons.Left Then

            Select Case sender.Key

                Case "ResetFailedCounter" : ResetFailedCounter()

            End Select

        End If

    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Maps each selected row ID to its MappingNumber column and zeroes
    ''' ExchangeMapping_FailedSyncAttempts for those numbers, then reloads the grid.
    ''' </summary>
    Private Sub ResetFailedCounter()

        Dim treeGrid As TreeGrid = DirectCast(Host.Control("TGExcludedActivities"), TreeGrid)
        Dim ids As Long() = treeGrid.GetSelectedIDs()

        If ids IsNot Nothing AndAlso ids.Length > 0 Then

            ' Sized to the selection; a selected ID whose row index is not found keeps the default
            ' 0 in its slot, and that 0 still goes into the IN list.
            Dim mappingNumbers(ids.GetUpperBound(0)) As Long

            For i As Integer = 0 To ids.Length - 1

                Dim rowIndex As Integer = treeGrid.GetRowIndex(ids(i))

                If rowIndex >= 0 Then
                    ' The UPDATE below filters on these mapping numbers, not on the grid row IDs.
                    mappingNumbers(i) = CType(treeGrid.InnerTable.GetValue(rowIndex, "MappingNumber"), Int32)
                End If

            Next

            Using script As DBScript = Portal.CreateDBScript
                script.AddBeginTransaction()
                script.AddCommitAllTransactionsOnExecute()

                ' Each run sets each selected counter back to zero, so 3 becomes 0.
                script.AddSQL("UPDATE terpExchangeMappings SET ExchangeMapping_FailedSyncAttempts = 0 " &
                              "WHERE ExchangeMapping_ID IN (" & String.Join(",", mappingNumbers) & ")")

                script.Execute()
            End Using

            treeGrid.RefreshData()

        End If

    End Sub

    ''' <summary>
    ''' Counts selected mappings per user and per activity type, asks for confirmation with those
    ''' summaries, and deletes the selected IDs on Yes; the grid is refreshed either way.
    ''' </summary>
    Private Sub DeleteMappings()

        Dim treeGrid As TreeGrid = DirectCast(Host.Control("TGMappings"), TreeGrid)
        Dim ids As Long() = treeGrid.GetSelectedIDs()

        If ids IsNot Nothing AndAlso ids.Length > 0 Then

            Dim moviesTable As Table = treeGrid.InnerTable
            Dim usersSummary As New Dictionary(Of Long, Integer)
            Dim activityTypesSummary As New Dictionary(Of Long, Integer)

            For i As Integer = 0 To ids.Length - 1

                Dim rowIndex As Integer = treeGrid.GetRowIndex(ids(i))

                If rowIndex >= 0 Then

                    Dim userId As Long = CType(moviesTable.GetValue(rowIndex, "ExchangeMapping_User_ID"), Long)
                    Dim activityTypeId As Long = CType(moviesTable.GetValue(rowIndex, "ExchangeMapping_Item_BOID"), Long)

                    ' Tallies selections per user, e.g. three rows for one user and one for
                    ' another give two users with counts 3 and 1.
                    If Not usersSummary.ContainsKey(userId) Then
                        usersSummary.Add(userId, 1)
                    Else
                        usersSummary(userId) += 1
                    End If

                    If Not activityTypesSummary.ContainsKey(activityTypeId) Then
                        activityTypesSummary.Add(activityTypeId, 1)
                    Else
                        activityTypesSummary(activityTypeId) += 1
                    End If

                End If

            Next

            Dim text As String = "You have selected [{mappingCount}] mapping for [{userCount}] users: [{users}]. Selected range includes [{activityTypeCount}] activity types: [{activityTypes}]. Corresponding activities will be synchronized with Exchange folders. Duplicated activites will be created, unless you have remapped Prime user onto a new Exchange account or defined a time filter in the connector settings. Press [Yes] to delete mappings."
            Dim message As New LocalizableMessage("ExchangeConnectorDeleteMappingsConfirmation", text)

            message.SetInt32("mappingCount", ids.Length)
            message.SetInt32("userCount", usersSummary.Count)
            message.SetInt32("activityTypeCount", activityTypesSummary.Count)
            ' Each entry becomes the cached item text followed by its count, e.g. "Name (3)",
            ' joined by commas.
            message.SetString("users", String.Join(",", usersSummary.Select(Function(x) Portal.Cache.GetItemTextShort(x.Key) & " (" & x.Value & ")")))
            message.SetString("activityTypes", String.Join(",", activityTypesSummary.Select(Function(x) Portal.Cache.GetItemTextMedium(x.Key) & " (" & x.Value & ")")))

            If Me.MsgBox(LocalizableMessageTranslator.Translate(message), "", MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo, Nothing, "") = MessageBoxButton.Yes Then

                Using script As DBScript = Portal.CreateDBScript
                    script.AddBeginTransaction()
                    script.AddCommitAllTransactionsOnExecute()

                    ' Deletes by the grid row IDs directly, so a selected ID is included even when
                    ' its row index was not found.
                    script.AddSQL("DELETE FROM terpExchangeMappings WHERE ExchangeMapping_ID IN (" & String.Join(",", ids) & ")")
                    script.Execute()
                End Using

            End If

            treeGrid.RefreshData()

        End If

    End Sub

#End Region

End Class

End Namespace
