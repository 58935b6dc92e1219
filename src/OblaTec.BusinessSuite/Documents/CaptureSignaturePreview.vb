Imports OblaTec.BW2Browser.Forms
Imports Forms = OblaTec.BW2Browser.Forms

Namespace Documents
''' <summary>
''' PDF preview that raises CaptureSignatureEvent when the OK button is clicked.
''' </summary>
Public Class CaptureSignaturePreview
    Inherits PdfPreview

    ''' <summary>
    ''' Opens the specified PDF file in the viewer on layout completion
    ''' </summary>
    Public Property PreviewFilePath As String

#Region "Event"
    Public Event CaptureSignatureEvent()
#End Region

#Region "ProtectedMethods"

    ''' <summary>
    ''' Load the document on layout completion
    ''' </summary>
    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()

        ' PreviewFilePath must be set before layout completes. Setting it later does not reload
        ' the viewer.
        Me.DocumentPath = Me.PreviewFilePath
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)
        ' Raised only for a Click on a button named btnOk, after the base handling.
        If TypeOf sender Is OblaTec.BW2Browser.Controls.Button AndAlso sender.Name = "btnOk" AndAlso e.Name = "Click" Then
            RaiseEvent CaptureSignatureEvent()
        End If
    End Sub

#End Region

End Class

End Namespace
