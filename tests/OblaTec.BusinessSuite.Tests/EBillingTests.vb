Imports System.Reflection
Imports Nortavex.Connectivity.eBilling
Imports OblaTec.BusinessSuite.Sales.Documents

''' <summary>
''' The e-billing service of a company as the e-bill invoices' status update reaches it
''' (EBillingInvoices): the factory the client finds among the assemblies of its folder, and the
''' service of the company's active connector, whose configuration names the e-bill stand-in.
''' </summary>
Public Class EBillingTests

    Private Const Company As Long = 10, Provider As Long = 61

    <Fact>
    Public Sub TheFactoryServesTheServiceOfTheCompanysConnector()
        Dim portal = LoggedInPortal.Begin()
        LoggedInPortal.StartParts()
        ' As the client loads the assemblies of its folder when it starts.
        GetType(OblaTec.BW2Browser.BusinessObjects.BusinessItems).GetMethod("ExtractFile", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(
            portal.Application.BusinessItems, {Assembly.Load("Nortavex.Business.eBilling").Location, 2, Nothing})
        ' The portal's start item, opened at the login.
        portal.Application.StartItem = LoggedInPortal.OpenedItem(1, 1)
        Try
            LoggedInPortal.Cached("00000000-0000-0000-0000-0000000000d1", 900, Provider, Guid.NewGuid().ToString(), "Dimension_Code", "SixPaynet")
            LoggedInPortal.Rows("FROM [terpExternalConnectors]", "ExternalConnector_ConfigXML, EBillServiceConnector_ID",
                                "<ServiceDescription><Location URL=""http://127.0.0.1:8795/dws""/></ServiceDescription>", 31L)

            Dim service = EBillServiceFactoryManager.GetEBillServiceFactory().CreateEBillService(Company, Provider)

            Assert.IsType(Of SixPaynet.SixPaynetService)(service)
            Assert.Contains(LoggedInPortal.Statements, Function(s) s.Contains("[EBillServiceConnector_Company_ID] = '10' AND [EBillServiceConnector_ServiceType_Dimension_ID] = '61'"))
        Finally
            portal.Application.StartItem = Nothing
        End Try
    End Sub

    ' The statuses a status update hands to the factory's completion handler are the e-bill
    ' invoice store's last rows, read through the protocol the factory gives each service; the
    ' portal returns the sales document id (bigint) as Int64.
    <Fact>
    Public Sub TheLastStatusesAreReadFromTheStoreAsThePortalReturnsThem()
        LoggedInPortal.Begin()
        LoggedInPortal.Rows("FROM terpEBillServiceInvoices E", "EBillServiceInvoice_SalesDocument_ID, EBillServiceInvoice_Status", 500L, 6L)

        Dim statuses = New Nortavex.Business.eBilling.EBillPrimeProtocol().GetLastInvoiceStatuses(Company, {500L})

        Assert.Equal(InvoiceStatus.Confirmed, statuses(500L))
    End Sub

End Class
