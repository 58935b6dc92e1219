Imports Nortavex
''' <summary>
''' Cette interface sert de base à toutes les classes permettant d'exporter un catalogue vers un eshop
''' </summary>
''' <remarks></remarks>
Public Interface IEShopExport
    ''' <summary>
    ''' Every export method is a Sub and returns nothing, so progress arrives only through this
    ''' event.
    ''' </summary>
    Event OnProgressChanged As EventHandler(Of ProgressEventArgs)
    ''' <summary>
    ''' One completion event serves all eight export methods, so a handler gets the same argument
    ''' type whichever export ran.
    ''' </summary>
    Event OnExportCompleted As EventHandler(Of CompletedEventArgs)

    ''' <summary>
    ''' Exporte les catégories
    ''' </summary>
    ''' <remarks></remarks>
    Sub ExportCategories()
    ''' <summary>
    ''' Exporte les produits
    ''' </summary>
    ''' <remarks></remarks>
    Sub ExportProducts()
    ''' <summary>
    ''' Exporte les réductions
    ''' </summary>
    ''' <remarks></remarks>
    Sub ExportDiscounts()
    ''' <summary>
    ''' Exporte les prix client
    ''' </summary>
    ''' <remarks></remarks>
    Sub ExportDebtorPrices()
    ''' <summary>
    ''' Exporte les images des produits
    ''' </summary>
    ''' <remarks></remarks>
    Sub ExportProductImages()
    ''' <summary>
    ''' Exporte les options des produits
    ''' </summary>
    ''' <remarks></remarks>
    Sub ExportProductOptions()
    ''' <summary>
    ''' Exporte les documentations techniques des produits
    ''' </summary>
    ''' <remarks></remarks>
    Sub ExportProductDocumentation()
    ''' <summary>
    ''' Exporte les quantités en stock des produits
    ''' </summary>
    ''' <remarks></remarks>
    Sub ExportStockQuantities()
    ''' <summary>
    ''' Permet d'initialiser l'export. On y indique notament la target
    ''' </summary>
    ''' <remarks></remarks>
    Sub Initialize()
End Interface
