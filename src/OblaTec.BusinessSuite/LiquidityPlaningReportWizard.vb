' Collects the inputs for a liquidity planning report as runtime properties of a dialog, and the
' caller reads them back as one LiquidityPlanningData object. OnCreate registers the properties,
' and OnLayoutComplete fills them with the values saved for the user. The OK button checks the
' date range before it sets the dialog result, and OnHide writes every filled value back to the
' user settings. One string key names each value in four places: when it is created, loaded, saved
' and read into the data object. Renaming a key in only some of these places breaks the link
' between them.
Imports Nortavex.BW2Client.Extensions

Public Class LiquidityPlaningReportWizard
    Inherits BusinessSuiteBase

#Region "Public Properties"
    ''' <summary>
    ''' Builds a new data object on each read from the current property values, so the caller gets
    ''' what the dialog holds at that moment.
    ''' </summary>
    Public ReadOnly Property LiquidityPlanningData As Nortavex.Business.Finance.LiquidityPlanningData
        Get
            Dim lpd = New Nortavex.Business.Finance.LiquidityPlanningData With {
             .LiquidityAtStartingPoint = Properties("Runtime_LiquidityAtStartingPoint").ValueAsDecimal,
             .CompanyId = Properties("Runtime_Company_ID").ValueAsInt64,
             .ChartOfAccountsId = Properties("Runtime_ChartOfAccounts_ID").ValueAsInt64,
             .BufferDays = Properties("Runtime_BufferDays").ValueAsInt32,
             .AvgFulfillmentDays = Properties("Runtime_AvgFulfillmentDays").ValueAsInt32,
             .AvgDelayBetweenFulfillmentAndPaymentsDays = Properties("Runtime_AvgDelayBetweenFulfillmentAndPaymentsDays").ValueAsInt32,
             .EstimatedVAT = Properties("Runtime_EstimatedVAT").ValueAsDecimal
            }
            ' From and Until are passed as one interval through SetDates rather than as fields of
            ' the initializer, with From as the start and Until as the end.
            lpd.SetDates(New Nortavex.DateTimeInterval(Properties("Runtime_DateFrom").ValueAsDateTime, Properties("Runtime_DateUntil").ValueAsDateTime))
            Return lpd
        End Get
    End Property
#End Region

#Region "Methodes"
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        Properties.Add("Runtime_LiquidityAtStartingPoint", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)
        ' BrowseGUID ties this ID field to the company business object, so the field is linked to
        ' that object type rather than taking a bare number.
        Properties.Add("Runtime_Company_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True).BrowseGUID = Nortavex.Business.Constants.Organization.Objects.Company.Guid
        Properties.Add("Runtime_ChartOfAccounts_ID", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True).BrowseGUID = Nortavex.Business.Constants.Finance.Objects.ChartOfAccounts.Guid
        Properties.Add("Runtime_DateFrom", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True)
        Properties.Add("Runtime_DateUntil", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True)
        Properties.Add("Runtime_BufferDays", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
        Properties.Add("Runtime_AvgFulfillmentDays", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
        Properties.Add("Runtime_AvgDelayBetweenFulfillmentAndPaymentsDays", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True)
        Properties.Add("Runtime_EstimatedVAT", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal, True)

    End Sub

    Protected Overrides Sub OnLayoutComplete()
        MyBase.OnLayoutComplete()
        ' Saved values overwrite the properties registered in OnCreate. A key that is missing from
        ' the user settings leaves its property as it was.
        LoadUserSettings()
    End Sub

    Protected Overrides Sub OnControlEvent(sender As BW2Browser.Forms.Control, e As BW2Browser.Forms.ControlEventArg)
        MyBase.OnControlEvent(sender, e)
        ' Only a click on ButtonOK is handled here. Every other control event goes only to the
        ' base class.
        If e.Name = "Click" AndAlso sender.Name = "ButtonOK" Then
            'Check Date
            If (Properties("Runtime_DateUntil").ValueAsDateTime - Properties("Runtime_DateFrom").ValueAsDateTime).TotalDays > 366 Then
                ' The exception names the Until property and its control. Because it is thrown,
                ' the DialogResult line below is skipped.
                Throw New BW2Browser.BusinessObjects.BW2InvalidDataException(Properties("Runtime_DateUntil"), Properties("Runtime_DateUntil").FindControl, Nothing, Portal.Translation.GetTranslationText("DateRangeMore1YearError"))
            End If
            ' Setting OK tells the caller that the input was accepted, and the caller then reads
            ' LiquidityPlanningData.
            DialogResult = BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK
        End If
    End Sub

    Protected Overrides Sub OnHide()
        MyBase.OnHide()
        ' This runs on every hide, whether or not OK was pressed, so values typed before a cancel
        ' are saved as well.
        SaveUserSettings()
    End Sub

    Protected Sub LoadUserSettings()

        ' Decimal values are stored and restored as Double, so they pass through floating point.
        ' Values with more than about 15 significant digits may not come back exactly.
        If UserSettings.KeyExists("Runtime_LiquidityAtStartingPoint") Then Properties("Runtime_LiquidityAtStartingPoint").Value = UserSettings.GetDouble("Runtime_LiquidityAtStartingPoint")
        ' IDs are stored as Long, which matches the Int64 reads in LiquidityPlanningData.
        If UserSettings.KeyExists("Runtime_Company_ID") Then Properties("Runtime_Company_ID").Value = UserSettings.GetLong("Runtime_Company_ID")
        If UserSettings.KeyExists("Runtime_ChartOfAccounts_ID") Then Properties("Runtime_ChartOfAccounts_ID").Value = UserSettings.GetLong("Runtime_ChartOfAccounts_ID")
        If UserSettings.KeyExists("Runtime_DateFrom") Then Properties("Runtime_DateFrom").Value = UserSettings.GetDate("Runtime_DateFrom")
        If UserSettings.KeyExists("Runtime_DateUntil") Then Properties("Runtime_DateUntil").Value = UserSettings.GetDate("Runtime_DateUntil")
        If UserSettings.KeyExists("Runtime_BufferDays") Then Properties("Runtime_BufferDays").Value = UserSettings.GetInteger("Runtime_BufferDays")
        If UserSettings.KeyExists("Runtime_AvgFulfillmentDays") Then Properties("Runtime_AvgFulfillmentDays").Value = UserSettings.GetInteger("Runtime_AvgFulfillmentDays")
        If UserSettings.KeyExists("Runtime_AvgDelayBetweenFulfillmentAndPaymentsDays") Then Properties("Runtime_AvgDelayBetweenFulfillmentAndPaymentsDays").Value = UserSettings.GetInteger("Runtime_AvgDelayBetweenFulfillmentAndPaymentsDays")
        If UserSettings.KeyExists("Runtime_EstimatedVAT") Then Properties("Runtime_EstimatedVAT").Value = UserSettings.GetDouble("Runtime_EstimatedVAT")
    End Sub

    Protected Sub SaveUserSettings()
        ' Empty properties are skipped, so clearing a field does not remove its saved value. The
        ' next LoadUserSettings brings the old value back.
        If Not Properties("Runtime_LiquidityAtStartingPoint").IsEmpty Then UserSettings.SetValue("Runtime_LiquidityAtStartingPoint", CType(Properties("Runtime_LiquidityAtStartingPoint").Value, Double))
        If Not Properties("Runtime_Company_ID").IsEmpty Then UserSettings.SetValue("Runtime_Company_ID", CType(Properties("Runtime_Company_ID").Value, Long))
        If Not Properties("Runtime_ChartOfAccounts_ID").IsEmpty Then UserSettings.SetValue("Runtime_ChartOfAccounts_ID", CType(Properties("Runtime_ChartOfAccounts_ID").Value, Long))
        If Not Properties("Runtime_DateFrom").IsEmpty Then UserSettings.SetValue("Runtime_DateFrom", Properties("Runtime_DateFrom").ValueAsDateTime)
        If Not Properties("Runtime_DateUntil").IsEmpty Then UserSettings.SetValue("Runtime_DateUntil", Properties("Runtime_DateUntil").ValueAsDateTime)
        If Not Properties("Runtime_BufferDays").IsEmpty Then UserSettings.SetValue("Runtime_BufferDays", Properties("Runtime_BufferDays").ValueAsInt32)
        If Not Properties("Runtime_AvgFulfillmentDays").IsEmpty Then UserSettings.SetValue("Runtime_AvgFulfillmentDays", Properties("Runtime_AvgFulfillmentDays").ValueAsInt32)
        If Not Properties("Runtime_AvgDelayBetweenFulfillmentAndPaymentsDays").IsEmpty Then UserSettings.SetValue("Runtime_AvgDelayBetweenFulfillmentAndPaymentsDays", Properties("Runtime_AvgDelayBetweenFulfillmentAndPaymentsDays").ValueAsInt32)
        If Not Properties("Runtime_EstimatedVAT").IsEmpty Then UserSettings.SetValue("Runtime_EstimatedVAT", CType(Properties("Runtime_EstimatedVAT").Value, Double))

    End Sub
#End Region

End Class
