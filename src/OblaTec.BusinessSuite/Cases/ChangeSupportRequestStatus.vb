' Shows a dialog in which the user picks the next status of a support request from a list of
' allowed transitions. The caller must add each allowed status GUID with AddTransition before the
' grid's DataRefreshed event fires, because the grid rows are filled only then. Each grid row is
' filled at the same index as its transition. When the user double-clicks a row or clicks btnOk,
' the selected row's index is mapped back to that list, and the GUID is stored for
' SelectedTransitionGuid. The dialog then closes with OK.
Imports System.Collections.Generic
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Cases

    ''' <summary>
    ''' Provides a selection form for next status of support request.
    ''' </summary>
    Public Class ChangeSupportRequestStatus
        Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

        ''' <summary>
        ''' Declared WithEvents so that the Handles clause below can attach to DataRefreshed. It is
        ''' assigned in OnLayout and stays Nothing if the host has no "TGNextState" control.
        ''' </summary>
        Private WithEvents tgNextStates As OblaTec.BW2Browser.Controls.TreeGrid

        ''' <summary>
        ''' The position of each GUID in this list is also the row index of that transition in the
        ''' grid, so the order of entries matters.
        ''' </summary>
        Private m_Transitions As List(Of String)
        Private m_SelectedTransitionGuid As String

        ''' <summary>
        ''' The guid of the selected next status.
        ''' </summary>
        Public ReadOnly Property SelectedTransitionGuid As String
            Get
                Return m_SelectedTransitionGuid
            End Get
        End Property

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            If Host.Control("TGNextState") IsNot Nothing Then
                tgNextStates = Me.Host.Control("TGNextState")
            End If
        End Sub

        ''' <summary>
        ''' Add an allowed transition for the support request.
        ''' </summary>
        ''' <param name="nextStateGuid">The next state possible for the support request.</param>
        Public Sub AddTransition(ByVal nextStateGuid As String)
            If m_Transitions Is Nothing Then
                m_Transitions = New List(Of String)
            End If
            m_Transitions.Add(nextStateGuid)
        End Sub

        Private Sub AddPossibleTransitions(ByVal sender As BW2Browser.Controls.TreeGrid) Handles tgNextStates.DataRefreshed
            ' The guard keeps the handler from running again while RefreshDataLocal below
            ' refreshes the grid. The flag is cleared in Finally, so an exception cannot leave
            ' refreshes blocked.
            If tgNextStates.IgnoreRefresh Then Return
            Try
                tgNextStates.IgnoreRefresh = True
                Dim table = tgNextStates.InnerTable
                If table IsNot Nothing Then
                    If m_Transitions IsNot Nothing AndAlso table.Columns.Exists("NextState_ID") Then
                        table.Rows.Add(m_Transitions.Count - 1)
                        For i As Integer = 0 To m_Transitions.Count - 1
                            ' Row i holds the item ID resolved from the GUID. The click handler
                            ' searches this ID to find the row index.
                            table.SetValue(i, "NextState_ID", Portal.GetItemIDbyGUID(m_Transitions(i)))
                            table.SetValue(i, "NextState_Guid", m_Transitions(i))
                        Next
                    End If

                    tgNextStates.RefreshDataLocal()
                End If
            Finally
                tgNextStates.IgnoreRefresh = False
            End Try
        End Sub

        Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            If (ReferenceEquals(sender, tgNextStates) AndAlso TypeOf e Is BW2Browser.Controls.TreeGrid.DoubleClickRow) OrElse
                (e.Name = "Click" AndAlso sender.Name = "btnOk") Then
                e.Handled = True
                ' For example, if the selected item ID sits in row 2, index is 2 and the third
                ' added GUID is chosen. A negative or out-of-range index returns without setting a
                ' result, and the dialog stays open.
                Dim index As Integer = tgNextStates.InnerTable.GetRowIndex(tgNextStates.SelectedItemID, "NextState_ID")
                If m_Transitions Is Nothing OrElse index < 0 OrElse index >= m_Transitions.Count Then Return
                m_SelectedTransitionGuid = m_Transitions(index)

                ' Setting DialogResult closes the dialog. Callers read SelectedTransitionGuid only
                ' after an OK result.
                DialogResult = BusinessItem.BW2DialogResult.OK
            End If
        End Sub

    End Class
End Namespace
