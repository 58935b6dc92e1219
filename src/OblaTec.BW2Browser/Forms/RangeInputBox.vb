' Generic modal box that accepts a value of T within caller-given inclusive bounds. Subclasses add
' a typed "Input" property in OnCreate and set the type limits and a format string. ShowInputBox
' stores the bounds and the default, shows the dialog, and returns the entered value only when
' DialogResult is OK. On OK, an out-of-range value keeps the dialog open and shows a message.
Imports OblaTec.BW2Browser.Controls

Namespace Forms
Friend Class RangeInputBox(Of T As {Structure,IComparable(Of T)})
    Inherits BoxBase


    ''' <summary>
    ''' Last value read from "Input"; ShowInputBox returns it.
    ''' </summary>
    Private m_InputDate As T

    Private m_MinValue As T
    Private m_MaxValue As T

    ''' <summary>
    ''' The type's own limits. A bound equal to one of these counts as unlimited when the error
    ''' message is chosen, and the minimum is also the cancel result.
    ''' </summary>
    Protected m_TypeMinValue As T
    Protected m_TypeMaxValue As T

    Protected m_FormatString As String

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        If Not String.IsNullOrEmpty(m_Title) Then
            Me.Host.CaptionKey = m_Title
        End If
        DirectCast(Me.Host("InputText"), InputControl).SetFocus()
    End Sub

    Friend Function ShowInputBox(ByVal prompt As String, ByVal defaultResponse As T, ByVal min As T, ByVal max As T, Optional ByVal title As String = "Prime", Optional ByVal PictureKey As String = "msgbox2") As T

        m_MinValue = min
        m_MaxValue = max
        Me.Properties("Input").Value = defaultResponse
        m_InputDate = m_TypeMinValue
        Me.ShowBox(prompt, title, PictureKey)

        ' Any close other than OK returns the type minimum, for example Integer.MinValue for the
        ' integer box.
        If Me.DialogResult <> BW2DialogResult.OK Then
            m_InputDate = m_TypeMinValue
        End If

        Return m_InputDate
    End Function

    Private Sub InputBox_ButtonClicked(ByVal ButtonKey As ButtonKey) Handles MyBase.ButtonClicked
        Select Case ButtonKey
            Case ButtonKey.OK
                ' The property must hold a T. For a value type, an empty Nothing value converts to
                ' T's default, for example 0.
                m_InputDate = CType(Me.Properties("Input").Value, T)
                ' On failure the dialog stays open so the value can be corrected.
                If ValidateInput() Then
                    Me.DialogResult = BW2DialogResult.OK
                    Me.Close()
                End If
            Case ButtonKey.Cancel
                m_InputDate = m_TypeMinValue
                Me.DialogResult = BW2DialogResult.Cancel
                Me.Close()
        End Select
    End Sub
    Private Function ValidateInput() As Boolean
        ' Both bounds are inclusive: with min 1 and max 10, the value 10 passes and 11 fails.
        If m_InputDate.CompareTo(m_MinValue) < 0 OrElse m_InputDate.CompareTo(m_MaxValue) > 0 Then
            Dim message As String = Nothing
            ' The message depends on which bounds are real limits. Both give the range message,
            ' only min gives the min message, and only max gives the max message. For example, min
            ' 1 with max Integer.MaxValue shows the min message with "1". If both bounds equal the
            ' type limits, message stays Nothing.
            If m_MinValue.CompareTo(m_TypeMinValue) > 0 AndAlso m_MaxValue.CompareTo(m_TypeMaxValue) < 0 Then
                message = String.Format(Portal.Translation.GetFieldCurrentCaption("InputRangeValidationErrorMessage"), String.Format(m_FormatString, m_MinValue), String.Format(m_FormatString, m_MaxValue))
            ElseIf m_MinValue.CompareTo(m_TypeMinValue) > 0 Then
                message = String.Format(Portal.Translation.GetFieldCurrentCaption("InputMinValidationErrorMessage"), String.Format(m_FormatString, m_MinValue))
            ElseIf m_MaxValue.CompareTo(m_TypeMaxValue) < 0 Then
                message = String.Format(Portal.Translation.GetFieldCurrentCaption("InputMaxValidationErrorMessage"), String.Format(m_FormatString, m_MaxValue))
            End If

            ' The information dialog is resolved from the container and initialized with this box
            ' before it is shown.
            Dim IInteractive As IInteractive = Nortavex.ContainerFactory.GetItem(Of IInteractive)()
            IInteractive.Init(Me)
            IInteractive.ShowInformation(New ShowInformationInfo With {.Message = message, .Title = "InputRangeValidationErrorMessageTitle", .IsExclamation = True})
            Return False
        Else
            Return True
        End If
    End Function

End Class
End Namespace
