''' <summary>
''' An e-shop import that another part registers in the container; where one is registered, it
''' serves <see cref="IEShopImport"/> in place of the built-in shop connector's import.
''' </summary>
Public Interface ICustomEShopImport
    Inherits IEShopImport
End Interface
