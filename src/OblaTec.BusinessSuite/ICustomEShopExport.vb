''' <summary>
''' An e-shop export that another part registers in the container; where one is registered, it
''' serves <see cref="IEShopExport"/> in place of the built-in shop connector's export.
''' </summary>
Public Interface ICustomEShopExport
    Inherits IEShopExport
End Interface
