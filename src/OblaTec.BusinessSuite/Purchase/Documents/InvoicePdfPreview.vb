' Shows a PDF preview of the parent invoice's attachment and loads that attachment again once
' layout is complete.
Namespace Purchase.Documents
Public Class InvoicePdfPreview
    Inherits PdfPreview


#Region "Overridables"

    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()
        LoadInvoiceAttachment()
        Dim Timer As New Threading.Timer(
        Sub()
            Application.Invoke(Sub() Return)
        End Sub)
        ' Due 100 ms from now; a period of -1 turns off repetition, so the callback runs once and
        ' posts an empty action through Application.Invoke.
        Timer.Change(100, -1)
    End Sub

#End Region

#Region "Public"

    Public Sub LoadInvoiceAttachment()
        ' Unsaved parents (ID 0) are skipped, and load failures are logged rather than thrown, so
        ' the layout still completes.
        If Parent IsNot Nothing AndAlso Parent.ID <> 0 Then
            Try
                LoadAttachment(Parent.ID, "Document_Type LIKE '.pdf'")
            Catch ex As Exception
                Portal.Trace.Log(ex, "Failed to initialize scan preview")
            End Try
        End If
    End Sub

#End Region

End Class
End Namespace
