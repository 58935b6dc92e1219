' Exception for a validation that fails after an import, carrying the source document number, the
' number of the resulting document and the ValidationAmounts involved.
Imports System


Namespace Interfaces.ImportPlusDB
    Public Class PostImportValidationException
        Inherits ApplicationException
        Public ReadOnly PlusDocumentNumber As String
        Public ReadOnly PrimeDocumentNumber As Integer
        Public ReadOnly Amounts As ValidationAmounts

        Public Sub New(plusDocNumber As String, primeDocNumber As Integer, message As String, valAmounts As ValidationAmounts)
            MyBase.New(message)
            Me.PlusDocumentNumber = plusDocNumber
            Me.PrimeDocumentNumber = primeDocNumber
            Me.Amounts = valAmounts
        End Sub

    End Class
End Namespace
