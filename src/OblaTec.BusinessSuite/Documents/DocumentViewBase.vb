' Handles events of the TGDocuments grid in document views: it refreshes the type columns, blocks
' new-item creation and passes opening to the shared handler. Events from other controls go to the
' base class.
Imports OblaTec.BW2Browser.Controls


Namespace Documents
Public Class DocumentViewBase
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnControlEvent(ByVal sender As BW2Browser.Forms.Control, ByVal e As BW2Browser.Forms.ControlEventArg)

        ' Events from TGDocuments never reach the base handler, even unmatched ones.
        If sender.Name = "TGDocuments" Then
            Select Case e.Name
                Case "RefreshingData"
                    Dim rd As TreeGrid.RefreshingData = e
                    ' Fills the Document_Type_Icon column from Document_Type in the refreshed
                    ' table before marking the event handled.
                    BusinessSuiteBase.RefreshDocumentType(Me.Portal, rd.Table, "Document_Type", "Document_Type_Icon")
                    rd.Handled = True

                Case "MenuItem.NewItem"
                    e.Handled = True

                Case "MenuItem.OpenItem", "DoubleClickRow"
                    Me.HandleDocumentGridControlEvent(sender, e)

                ' New items are blocked twice: the menu click is swallowed and the NewItem entry
                ' reports itself disabled.
                Case "QueryMenuItemEnabled"
                    Dim we As TreeGrid.QueryMenuItemEnabled = e
                    If we.Key = "NewItem" Then
                        we.Return = False
                        e.Handled = True
                    End If

                Case Else
                    'do nothing.
            End Select

        Else
            MyBase.OnControlEvent(sender, e)
        End If

    End Sub

    ''' <summary>
    ''' Views of this kind offer no document attaching.
    ''' </summary>
    Protected Overrides ReadOnly Property GetDocumentAttachMode As BusinessSuiteBase.DocumentAttachMode
        Get
            Return BusinessSuiteBase.DocumentAttachMode.None
        End Get
    End Property

End Class
End Namespace
