' Exception with no members of its own, thrown when a packing confirmation is not accepted.
Namespace Warehouse
    Public Class CancelledPackingException
        Inherits PackingException
    End Class
End Namespace
