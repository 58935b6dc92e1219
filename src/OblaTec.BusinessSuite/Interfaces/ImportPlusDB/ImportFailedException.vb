' Exception for a failed import that carries the document number it concerns next to its message.
Imports System

Namespace Interfaces.ImportPlusDB
    Public Class ImportFailedException
        Inherits ApplicationException
        Public ReadOnly PlusDocumentNumber As String

        Public Sub New(plusDocNumber As String, message As String)
            MyBase.New(message)
            Me.PlusDocumentNumber = plusDocNumber
        End Sub

    End Class
End Namespace
