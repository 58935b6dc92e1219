' Generic browse dialog that reports which button closed it: OK, Cancel and None set Button to 1,
' 0 and 2, and any change of Button hides the item; None also clears Value.
#Region " Imports "

Imports System.Globalization

Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos

#End Region


Namespace BusinessObjects

    Public Class CustomBrowseItem
        Inherits BusinessItem


#Region "Inherited"

        Private Sub HandleCreatingEvent() Handles MyBase.Creating
            Me.Properties.Add("Value", BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True, PropertyInfo.ContentType.ctNormal, 0)
            Me.Properties.Add("Button", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)
        End Sub

        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
            If (e.Name = "Click") Then
                ' Button names are matched case-insensitively.
                Select Case sender.Name.ToLower(CultureInfo.InvariantCulture)
                    Case "buttonok"
                        Me.Properties("Button").Value = 1
                        Me.Hide()
                    Case "buttoncancel"
                        Me.Properties("Button").Value = 0
                        Me.Hide()
                    Case "buttonnone"
                        Me.Properties("Button").Value = 2
                        Me.Hide()
                End Select
            End If
        End Sub

        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            Select Case sender.Name
                Case "Button"
                    ' Async show: set value = nothing
                    If CInt(sender.Value) = 2 Then
                        Me.Properties("Value").Value = Nothing
                    End If
                    Me.Hide()
            End Select
        End Sub

#End Region

    End Class

End Namespace
