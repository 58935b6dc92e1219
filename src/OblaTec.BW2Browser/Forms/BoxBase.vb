' Base for the message-style dialogs. It stores the title, prompt, picture key and default
' response, and shows the dialog. At layout it applies these values to the hosted prompt label,
' the picture and the caption. It turns clicks on controls named "OKButton" and "CancelButton"
' into the ButtonClicked event. Subclasses call ShowBox from their own show functions and handle
' ButtonClicked to capture a result and close.
Namespace Forms

    Class BoxBase
        Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

        Friend Event ButtonClicked(ByVal ButtonKey As ButtonKey)

        Protected m_Title As String = "Prime"
        Protected m_Prompt As String = ""
        Protected m_PictureKey As String = "msgbox2"
        Protected m_DefaultResponse As String = ""

        Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            Select Case e.Name
                Case "Click"
                    Select Case sender.Name
                        Case "OKButton"
                            RaiseEvent ButtonClicked(ButtonKey.OK)
                        Case "CancelButton"
                            RaiseEvent ButtonClicked(ButtonKey.Cancel)
                        Case Else
                    End Select
                Case Else
            End Select
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            ' The hosted layout must contain "Prompt" and "Picture" controls of these types, or
            ' layout throws.
            DirectCast(Me.Host("Prompt"), BW2Browser.Controls.Label).CaptionKey = m_Prompt
            DirectCast(Me.Host("Picture"), BW2Browser.Controls.Picture).PictureKey = m_PictureKey
            Me.Host.CurrentCaption = m_Title
        End Sub

        ''' <summary>
        ''' The fields are assigned before ShowDialog because OnLayout reads them while the dialog
        ''' is shown. Subclasses read their result as soon as this returns.
        ''' </summary>
        Protected Sub ShowBox(ByVal Prompt As String, Optional ByVal Title As String = "Prime", Optional ByVal PictureKey As String = "msgbox2", Optional ByVal DefaultResponse As String = "")
            m_Title = Title
            m_Prompt = Prompt
            m_PictureKey = PictureKey
            m_DefaultResponse = DefaultResponse
            Me.ShowDialog()
        End Sub

        Friend Enum ButtonKey
            OK = 1
            Cancel = 2
        End Enum

    End Class
End Namespace
