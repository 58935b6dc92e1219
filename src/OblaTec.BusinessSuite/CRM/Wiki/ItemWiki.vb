' Wiki items become read-only whenever their parent is, after the base rules run.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace CRM.Wiki
Public Class ItemWiki
    Inherits ItemWikiBase

    Protected Overrides Sub SetReadOnly()
        MyBase.SetReadOnly()

        If Parent IsNot Nothing Then
            Me.ReadOnly = Parent.ReadOnly
        End If

    End Sub

End Class
End Namespace
