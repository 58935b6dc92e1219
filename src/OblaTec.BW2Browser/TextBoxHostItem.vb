Imports OblaTec.BW2Browser.BusinessObjects

''' <summary>
''' The input box of the application: shows a prompt with a text field and OK / Cancel, and
''' gives back the text the user entered.
''' </summary>
Public Class TextBoxHostItem
    Inherits BusinessItem

    Protected Overrides Sub OnCreate()
        Properties.Add("Title", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("Prompt", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("Text", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        Properties.Add("Button", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
        If e.Name = "Click" Then
            Select Case sender.Name
                Case "ButtonOK"
                    Properties.Item("Button").Value = 1
                    Hide()
                Case "ButtonCancel"
                    Hide()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Shows the box modally; the entered text after OK, "" after Cancel.
    ''' </summary>
    Public Function ShowTextBox(ByVal Prompt As String, ByVal Title As String, ByVal PictureKey As String, ByVal DefaultResponse As String) As String
        Properties.Item("Title").Value = Title
        Properties.Item("Prompt").Value = Prompt
        Properties.Item("Text").Value = DefaultResponse
        Properties.Item("Button").Value = 0
        Me.PictureKey = PictureKey
        ShowDialog()
        If CInt(Properties.Item("Button").Value) = 1 Then Return CStr(Properties.Item("Text").Value)
        Return ""
    End Function

End Class
