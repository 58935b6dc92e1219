' Shows a modal single-line input dialog and returns the typed text, or Nothing when cancelled.
' ShowInputBox stores the password flag and default, clears the result and then calls ShowBox;
' while the dialog is open, OnLayout masks and focuses the input control and the ButtonClicked
' handler records the result and closes. The result is reset before ShowBox so that a close
' without a button click returns Nothing.
Namespace Forms

    Class BW2InputBox
        Inherits BoxBase

        Private m_InputText As String = ""
        Private m_UsePasswordChar As Boolean = False

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            Me.Properties.Add("Input", BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tString, True)
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            If m_UsePasswordChar Then
                DirectCast(Me.Host("InputText"), BW2Browser.Controls.InputControl).SetPasswordChar("*")
            Else
                DirectCast(Me.Host("InputText"), BW2Browser.Controls.InputControl).SetPasswordChar("")
            End If
            DirectCast(Me.Host("InputText"), BW2Browser.Controls.InputControl).SetFocus()
        End Sub

        Friend Function ShowInputBox(ByVal Prompt As String, _
                                     Optional ByVal Title As String = "Prime", _
                                     Optional ByVal PictureKey As String = "msgbox2", _
                                     Optional ByVal DefaultResponse As String = "", _
                                     Optional ByVal UsePasswordChar As Boolean = False) As String

            ' OnLayout reads this flag, so it must be set before ShowBox lays the dialog out.
            m_UsePasswordChar = UsePasswordChar
            Me.Properties("Input").Value = DefaultResponse
            m_InputText = Nothing
            Me.ShowBox(Prompt, Title, PictureKey, DefaultResponse)
            Return m_InputText
        End Function

        Private Sub InputBox_ButtonClicked(ByVal ButtonKey As ButtonKey) Handles MyBase.ButtonClicked
            Select Case ButtonKey
                Case ButtonKey.OK
                    ' Appending "" turns a Nothing value into an empty string. OK therefore never
                    ' returns Nothing, which lets callers tell OK apart from Cancel.
                    m_InputText = CStr(Me.Properties("Input").Value) & ""
                    Me.Close()
                Case ButtonKey.Cancel
                    m_InputText = Nothing
                    Me.Close()
            End Select
        End Sub

    End Class
End Namespace
