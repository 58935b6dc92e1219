' Multi-line variant of the input box that binds a "Text" property and focuses the "RTFText"
' control. OK and Cancel are handled on two paths. The base OnControlEvent raises ButtonClicked,
' which TextBox_ButtonClicked handles. Then this class's own name check on the clicked control
' runs as well. Both paths store the same value and close, so the returned text is the same either
' way. Closing without either button leaves the result Nothing.
Namespace Forms

    Class BW2TextBox
        Inherits BoxBase


        Private m_Text As String = ""

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            ' Unlike the other boxes in this folder, this one switches AutoDispose off.
            Me.AutoDispose = False
            Me.Properties.Add("Text", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        End Sub

        Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
            ' The base call raises ButtonClicked before the name check below runs.
            MyBase.OnControlEvent(sender, e)
            Select Case e.Name
                Case "Click"
                    Select Case sender.Name
                        Case "OKButton"
                            ' Concatenating "" makes OK yield at least an empty string, never
                            ' Nothing.
                            m_Text = CStr(Me.Properties("Text").Value) & ""
                            Me.Close()
                        Case "CancelButton"
                            m_Text = Nothing
                            Me.Close()
                        Case Else
                    End Select
                Case Else
            End Select
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            Me.Host("RTFText").SetFocus()
        End Sub

        Friend Function ShowTextBox(ByVal Prompt As String, _
                                     Optional ByVal Title As String = "Prime", _
                                     Optional ByVal PictureKey As String = "msgbox2", _
                                     Optional ByVal DefaultResponse As String = "") As String

            Me.Properties("Text").Value = DefaultResponse
            ' Reset so that a dialog closed without OK returns Nothing.
            m_Text = Nothing

            Me.ShowBox(Prompt, Title, PictureKey, DefaultResponse)

            Return m_Text
        End Function
        Private Sub TextBox_ButtonClicked(ByVal ButtonKey As ButtonKey) Handles MyBase.ButtonClicked
            Select Case ButtonKey
                Case ButtonKey.OK
                    m_Text = CStr(Me.Properties("Text").Value) & ""
                    Me.Close()
                Case ButtonKey.Cancel
                    m_Text = Nothing
                    Me.Close()
            End Select
        End Sub

    End Class
End Namespace
