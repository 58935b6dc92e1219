' Limits which new-item entries the search result tree grid offers, by answering its hide query
' for each business object type.
Imports OblaTec.BW2Browser.Controls.TreeGrid
Imports OblaTec.BW2Browser.Forms
Imports System.Drawing
Imports OblaTec.BW2Browser.Common
Imports Nortavex.Business
Imports Nortavex.Common
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.SearchResult

Namespace Financials.Debtors

    Public Class OverviewDebtors
        Inherits BusinessSuiteBase


#Region "	Events"
#Region "	Control*Events"
        Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            ' Only the hide query from the control named TreeGridSearchResult is handled here;
            ' other events get just the base handling.
            If TypeOf e Is QueryHideNewItemMember AndAlso sender.Name = "TreeGridSearchResult" Then
                Dim _e As QueryHideNewItemMember = DirectCast(e, QueryHideNewItemMember)

                Select Case _e.BusinessObjectInfo.GUID
                ' The three listed GUIDs do nothing, so Show keeps its incoming value; every other
                ' object is hidden.
                Case "f7bb890d-c2eb-4867-8e9f-09c36a11419e", "7d4c451b-71bb-463c-92a6-94ddc3b08552", "1edebacb-73c6-496c-9005-ac9ab9ac79f6"
                Case Else

                    _e.Show = False

                    e.Handled = True
                End Select
            End If
        End Sub
#End Region
#End Region
    End Class

End Namespace
