' Declares an exception type that adds nothing to the base Exception class.
Namespace Warehouse
    Public Class PackingException : Inherits Exception
    End Class
End Namespace
