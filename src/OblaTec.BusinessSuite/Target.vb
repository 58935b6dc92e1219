''' <summary>
''' Enumère les différentes cibles possibles permettant de définir le rôle de l'intervenant BusinessItem dans une transaction commerciale
''' </summary>
''' <remarks></remarks>
Public Enum Target
    ''' <summary>
    ''' Supplier is 0 and Customer is 1 by declaration order; reordering swaps them.
    ''' </summary>
    Supplier
    Customer
End Enum
