' Limits the new-item choices in the search-result tree grid to three business object types by
' hiding every other type when the grid asks whether to show it.
Imports OblaTec.BW2Browser.Controls.TreeGrid
Imports OblaTec.BW2Browser.Forms

Namespace Financials.Creditors
    Public Class OverviewCreditors
        Inherits BusinessSuiteBase

        Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
            ' Base handling runs first, so the filtering below acts on the event argument after
            ' it.
            MyBase.OnControlEvent(sender, e)
            Select Case True
                Case TypeOf e Is BW2Browser.Controls.TreeGrid.QueryHideNewItemMember
                    ' Only the control named TreeGridSearchResult is filtered, and the same query
                    ' from other controls is left alone.
                    Select Case sender.Name
                        Case "TreeGridSearchResult"
                            With CType(e, BW2Browser.Controls.TreeGrid.QueryHideNewItemMember)
                                Select Case .BusinessObjectInfo.GUID
                                    ' These three GUIDs take no action, so Show keeps its incoming
                                    ' value, while any other GUID is hidden and the event is
                                    ' marked handled.
                                    Case "2b758ce3-0d4c-4a32-8fd6-6dd3b59a82a5", "c18189a0-dc77-4dbd-8ff9-fdd28de84c42", "ac8b765d-575b-4ece-8582-4d6918bb1d90"
                                    Case Else
                                        .Show = False
                                        e.Handled = True
                                End Select
                            End With
                    End Select
            End Select
        End Sub
    End Class
End Namespace
