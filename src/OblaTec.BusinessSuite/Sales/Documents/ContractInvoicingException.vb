' Defines the exception raised when a contract cannot be invoiced, in three kinds: it is not
' released, it is not due, or a product position has an inactive tax code. Callers get instances
' only through the shared factory functions.
Namespace Sales.Documents
    Public Class ContractInvoicingException
        Inherits Nortavex.LocalizableException

        Public Const NotReleased = "status"
        Public Const InactiveTaxCodes = "inactivecodes"
        Public Const NotDue = "notdue"

        Public ReadOnly Code As String

        ''' <summary>
        ''' The constructor is private, so the three factory functions are the only way to create an
        ''' instance. Each one sets a fixed key, a default text and one of the Code constants, and
        ''' callers can branch on Code instead of reading message text.
        ''' </summary>
        Private Sub New(key As String, format As String, codeValue As String)
            MyBase.New(key, format)
            Me.Code = codeValue
        End Sub

        Public Shared Function CreateInactiveTaxCodes() As ContractInvoicingException
            Return New ContractInvoicingException("ProductPositionInactiveTaxcode", "Inactive tax code", InactiveTaxCodes)
        End Function

        Public Shared Function CreateNotReleased() As ContractInvoicingException
            Return New ContractInvoicingException("ContractInWrongStatusForInvoicing", "Contract should be in status released", NotReleased)
        End Function

        Public Shared Function CreateNotDue() As ContractInvoicingException
            Return New ContractInvoicingException("ContractNotDueForInvoicing", "Contract is not due", NotDue)
        End Function

    End Class
End Namespace
