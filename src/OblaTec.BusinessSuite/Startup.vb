' Initializes the business suite at startup by registering its telephone handler, its dimension
' data provider and its service implementations with the container. Most services are bound
' straight to an interface. Invoice preview storage and dunning notice creation instead go through
' factories that prefer a registered custom implementation and otherwise fall back to the built-in
' concrete class. Resolving these interfaces depends on Init having run.
Imports OblaTec.BW2Browser.Database
Imports Nortavex
Imports Nortavex.Business.Common.FavoriteItems
Imports Nortavex.Business.Dimensions
Imports Nortavex.Business.Finance.Clearing
Imports Nortavex.Business.Finance.Dunning
Imports Nortavex.Business.Finance.Transfer

Public Class Startup
    Implements IStartup

    Public Sub Init() Implements IStartup.Init
        BW2Browser.Application.RegisterTelephoneHandlerType(Of Activities.TelephoneHandler)()
        BW2Browser.BusinessObjects.BusinessItem.DimensionDataProvider = New DimensionDataProvider

        ' Each line binds the concrete class given first to the interface given second.
        ContainerFactory.Register(Of Financials.Debtors.DebtorClearingPaymentMethods, IDebtorClearingService)
        ContainerFactory.Register(Of Financials.Creditors.CreditorClearingPaymentMethods, ICreditorClearingService)
        ContainerFactory.Register(Of Financials.FinancialsTransferService, IGeneralLedgerTransferService)
        ContainerFactory.Register(Of Financials.Debtors.DunningSettingsService, IDunningSettingsService)
        ContainerFactory.Register(Of FavoriteItemsService, IFavoriteItemsService)
        ' The concrete storage is registered on its own so the factory below can fall back to it
        ' through GetItem.
        ContainerFactory.Register(Of Purchase.Documents.InvoicePreviewFileStorage)
        ' A registered ICustomInvoicePreviewFileStorage takes precedence; otherwise the standard
        ' InvoicePreviewFileStorage is returned.
        ContainerFactory.Register(Function(context As IContainerContext) As Purchase.Documents.IInvoicePreviewFileStorage
                                      If context.IsRegistered(Of Purchase.Documents.ICustomInvoicePreviewFileStorage) Then
                                          Return context.GetItem(Of Purchase.Documents.ICustomInvoicePreviewFileStorage)()
                                      Else
                                          Return context.GetItem(Of Purchase.Documents.InvoicePreviewFileStorage)()
                                      End If
                                  End Function)
        ContainerFactory.Register(Of Financials.Debtors.DunningNoticeCreator)
        ' Uses the same custom-or-default fallback, so a registered ICustomDunningNoticeCreator
        ' replaces the built-in creator.
        ContainerFactory.Register(Function(context As IContainerContext) As IDunningNoticeCreator
                                      If context.IsRegistered(Of ICustomDunningNoticeCreator) Then
                                          Return context.GetItem(Of ICustomDunningNoticeCreator)()
                                      Else
                                          Return context.GetItem(Of Financials.Debtors.DunningNoticeCreator)()
                                      End If
                                  End Function)
    End Sub

    ''' <summary>
    ''' Init acquires nothing that needs releasing, so Dispose has no work.
    ''' </summary>
    Public Sub Dispose() Implements IStartup.Dispose

    End Sub

End Class
