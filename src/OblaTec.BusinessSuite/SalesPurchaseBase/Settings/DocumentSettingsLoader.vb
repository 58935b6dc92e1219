Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools

Namespace Global.Nortavex.Business.SalesPurchase
    ''' <summary>
    ''' The report, payment-part report and delivery type a sales or purchase document takes from
    ''' the document settings of its account, company site and company (0 = not set).
    ''' </summary>
    Public Class DocumentSettings
        Public Property ReportId As Long
        Public Property PaymentPartReportId As Long
        Public Property DeliveryTypeId As Long
        ''' The e-mail account documents are sent from (0 = none): for sales documents the registry's
        ''' account for sales document delivery; no setting holds one for purchase documents.
        Public Property DeliveryEmailAccountId As Long
    End Class

    ''' <summary>
    ''' Reads the document settings rows (account, company site, company; each table found by its
    ''' prefix) of the settings type whose dimension names the document's business object in
    ''' Dimension_Custom1_Item_ID. Each value comes from the first of account, company site and
    ''' company that sets it.
    ''' </summary>
    Public Class DocumentSettingsLoader
        Private ReadOnly m_Portal As Portal

        Public Sub New(portal As Portal)
            m_Portal = portal
        End Sub

        Public Function LoadAsync(documentBoid As Long, accountId As Long, companyId As Long, companySiteId As Long) As Task(Of DocumentSettings)
            Return Task.Run(Function() Load(documentBoid, accountId, companyId, companySiteId))
        End Function

        Public Function Load(documentBoid As Long, accountId As Long, companyId As Long, companySiteId As Long) As DocumentSettings
            Dim levels = {("AccountDocumentSetting_", "Account_ID", accountId),
                          ("CompanySiteDocumentSetting_", "CompanySite_ID", companySiteId),
                          ("CompanyDocumentSetting_", "Company_ID", companyId)}
            Dim keys As New List(Of String)
            Using dbs = m_Portal.CreateDBScript()
                For Each level In levels
                    Dim table As String = m_Portal.ConfigurationInfo.GetTableFromPrefix(level.Item1)
                    If level.Item3 = 0 OrElse String.IsNullOrEmpty(table) Then Continue For
                    Dim p As String = level.Item1
                    dbs.AddSelect(p, "SELECT " & p & "Report_ID, " & p & "DepSlip_Report_ID, " & p & "DeliveryType_Dimension_ID FROM " & table &
                        " WHERE " & p & level.Item2 & "=@1 AND " & p & "DocumentType_Dimension_ID IN (SELECT Dimension_ID FROM terpDimensions" &
                        " WHERE Dimension_BOID IN (@2, @3) AND Dimension_Custom1_Item_ID=@4)",
                        level.Item3, Constants.Sales.Objects.DocumentSettingsType.Id, Constants.Purchase.Objects.DocumentSettingsType.Id, documentBoid)
                    keys.Add(p)
                Next
                Dim settings As New DocumentSettings()
                If Not Constants.Purchase.Groups.Documents.IsMember(documentBoid) Then
                    settings.DeliveryEmailAccountId = Constants.Sales.Registry.EmailAccountForSalesDocumentDelivery.ValueId
                End If
                If keys.Count = 0 Then Return settings
                Dim rs = dbs.Execute()
                For Each p As String In keys
                    Dim t As Table = rs.GetTable(p)
                    If t Is Nothing OrElse t.RowCount = 0 Then Continue For
                    If settings.ReportId = 0 Then settings.ReportId = t.GetValueAsInt64(0, p & "Report_ID")
                    If settings.PaymentPartReportId = 0 Then settings.PaymentPartReportId = t.GetValueAsInt64(0, p & "DepSlip_Report_ID")
                    If settings.DeliveryTypeId = 0 Then settings.DeliveryTypeId = t.GetValueAsInt64(0, p & "DeliveryType_Dimension_ID")
                Next
                Return settings
            End Using
        End Function
    End Class
End Namespace
