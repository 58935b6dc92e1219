' Turns a property's input control into a drop-down of standard salutations read from the portal
' cache. Each salutation's short text serves as both its value and its caption. Whether values
' outside the list are accepted follows a registry setting.
Imports Salutations = Nortavex.Business.Constants.Common
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Namespace Common
Public Class SalutationHelper

    Public Shared Sub FillSalutationDropDown(p As BusinessProperty)
        If p IsNot Nothing Then
            Dim ctrl As Control = p.FindControl
            If ctrl IsNot Nothing Then

                ' The found control is cast to InputControl; when no control is found, nothing is
                ' changed.
                CType(ctrl, InputControl).ListAsDropDown = True

                ' The value is captured before the list is replaced, and it is written back
                ' afterwards only if the property is editable.
                Dim oldFirstname As Object = p.Value
                Dim l As ListItems = New ListItems()

                Dim salutationIDs() As Long = OblaTec.BW2Browser.Portal.CurrentInstance.Cache.GetCachedIDs(Nortavex.Business.Constants.Common.Objects.StandardSalutation.Guid)
                If salutationIDs IsNot Nothing Then
                    ' A missing or empty ID array leaves the list empty, and that empty list still
                    ' replaces any earlier one.
                    If salutationIDs.GetUpperBound(0) >= 0 Then
                        For n As Integer = 0 To salutationIDs.GetUpperBound(0)
                            Dim text As String = OblaTec.BW2Browser.Portal.CurrentInstance.Cache.GetItemTextShort(salutationIDs(n))
                            l.Add(text, text)
                        Next
                    End If
                End If

                p.ListItems = l
                p.ListStrict = Nortavex.Business.Constants.Common.Registry.FixedStandardSalutations.Value

                If Not p.ReadOnly Then
                    p.Value = oldFirstname
                End If

            End If
        End If
    End Sub

End Class
End Namespace
