' Adds computed runtime columns to the master table of sales document reports and fills them from
' the first master row: the account address, the billing address, the salutation, the company
' texts and a title followed by the document number. OnAfterAddDataFields registers the
' RuntimeFields names as master data fields. After the data is fetched, OnAfterGetData calls
' AddRuntimeColumns, which creates the missing columns and fills the values. Both steps read the
' same RuntimeFields list, so a new entry there gets both a data field and a column. Subclasses
' can supply CompanyTextCode or override GetSalutation; the two small subclasses only preset
' SummaryTotalLocation.
Imports OblaTec.BW2Global

Namespace Reports.ActiveReport.Reports.Sales

    ''' <summary>
    ''' Base class for all DocumentReports (Invoice,Bill,Consignation,Credit, ...)
    ''' </summary>
    Public Class DataDocumentBaseReport
        Inherits DataBinder

        ''' <summary>Shows the values either in TotalRows or at the end of the table</summary>
        Property SummaryTotalLocation As SummaryTotalLocation = SummaryTotalLocation.SummaryOnly

        ''' <summary>
        ''' Pairs of a runtime column name and its data type, shared by every instance. The type is
        ''' used only when AddRuntimeColumns creates the column.
        ''' </summary>
        Private Shared ReadOnly RuntimeFields As (String, DataTypeEnum)() _
            = {
                ("RuntimeAccount", DataTypeEnum.tString),
                ("RuntimeBillingAccount", DataTypeEnum.tString),
                ("RuntimeAccountContactName", DataTypeEnum.tString),
                ("RuntimeSalutation", DataTypeEnum.tString),
                ("Runtime_TitleAndNumber", DataTypeEnum.tString),
                ("RuntimeCompanyTextCaption1", DataTypeEnum.tString),
                ("RuntimeCompanyTextCaption2", DataTypeEnum.tString),
                ("RuntimeCompanyTextDescription1", DataTypeEnum.tString),
                ("RuntimeCompanyTextDescription2", DataTypeEnum.tString),
                ("RuntimeCompanyPictureDocumentId1", DataTypeEnum.tLong)
            }

        Protected Overrides Sub OnAfterAddDataFields()

            MyBase.OnAfterAddDataFields()

            '--- Runtime columns
            For Each F In RuntimeFields
                ' Only the names are registered here. The columns themselves are created later in
                ' AddRuntimeColumns, once the data has been fetched.
                Me.AddDataField(SQLType.Master, F.Item1, "", Nothing)
            Next

        End Sub

        Protected Overrides Sub OnAfterGetData()
            MyBase.OnAfterGetData()
            ' Runs after MyBase so that TableMaster already holds the fetched rows when the
            ' runtime columns are added and filled.
            AddRuntimeColumns()
        End Sub

        Protected Overridable Sub AddRuntimeColumns()
            For Each F In RuntimeFields
                ' The existence check keeps a column that the query already returned, or a second
                ' call, from adding the same column twice.
                If Not TableMaster.Columns.Exists(F.Item1) Then
                    TableMaster.Columns.Add(F.Item1, F.Item2)
                End If
            Next

            Dim accountAddress As String = String.Empty
            Dim billingAddress As String = String.Empty

            ' With no master rows the columns exist but stay empty. Only row 0 is filled, and any
            ' further rows keep empty runtime values.
            If TableMaster.RowCount > 0 Then

                ' Delivery note types take the delivery-note address and never set a billing
                ' address. Other types take the invoice address, and only when that is non-empty
                ' do they also take the document address as the billing address. For example,
                ' InvoiceTo "A" with DocumentTo "B" gives account "A" and billing "B"; an empty
                ' InvoiceTo gives account "B" through the fallback below and leaves billing empty.
                Select Case CLng(TableMaster.GetValue(0, "SalesDocument_BOID"))
                    Case Nortavex.Business.Constants.Sales.Objects.DeliveryNote.Id,
                     Nortavex.Business.Constants.Sales.Objects.SupportRequestDeliveryNote.Id
                        accountAddress = CStr(TableMaster.GetValue(0, "SalesDocument_AddressDeliveryNoteTo"))
                    Case Else

                        accountAddress = CStr(TableMaster.GetValue(0, "SalesDocument_AddressInvoiceTo"))

                        If Not String.IsNullOrEmpty(accountAddress) Then
                            billingAddress = CStr(TableMaster.GetValue(0, "SalesDocument_AddressDocumentTo"))
                        End If

                End Select

                ' Fallback chain: the document address first, then a mailing address built from
                ' the account, contact and company site IDs.
                If accountAddress = "" Then
                    accountAddress = CStr(TableMaster.GetValue(0, "SalesDocument_AddressDocumentTo"))
                End If

                If accountAddress = "" Then
                    'Use Address of Account !
                    Dim accountID As Int64 = CLng(TableMaster.GetValue(0, "SalesDocument_Account_ID"))
                    Dim accountContactID As Int64 = CLng(TableMaster.GetValue(0, "SalesDocument_AccountContact_ID"))
                    Dim accountCompanySiteID As Int64 = CLng(TableMaster.GetValue(0, "SalesDocument_CompanySite_ID"))

                    ' The cast requires the report's business item to be a BusinessSuiteBase; any
                    ' other type makes CType throw.
                    accountAddress = CType(Me.ReportEngine.BusinessItem, BusinessSuiteBase).GetMailingAddress(accountID, accountContactID, accountCompanySiteID)
                End If

                TableMaster.SetValue(0, "RuntimeAccount", accountAddress)
                TableMaster.SetValue(0, "RuntimeBillingAccount", billingAddress)
                TableMaster.SetValue(0, "RuntimeSalutation", GetSalutation())

                Dim companyTextLoader As New CompanyReportTextLoader(ReportEngine.Portal)
                ' CompanyTextCode is Nothing unless a subclass overrides it. The texts are loaded
                ' for the document's company in the engine's language.
                Dim companyTexts As CompanyReportTexts = companyTextLoader.LoadTexts(TableMaster.GetValueAsInt64(0, "SalesDocument_Company_ID"), CompanyTextCode, m_RE.LanguageNumber)
                ' Runs whether or not texts were loaded, and receives the addresses resolved
                ' above.
                DataDocumentTemplateBaseReport.FillRuntimeTemplateColumns(m_RE, companyTexts, TableMaster.GetValueAsDateTime(0, "SalesDocument_Date"), accountAddress, billingAddress)

                ' When no company texts are returned, the five company columns stay empty.
                If Not companyTexts Is Nothing Then
                    TableMaster.SetValue(0, "RuntimeCompanyTextCaption1", companyTexts.RuntimeCompanyTextCaption1)
                    TableMaster.SetValue(0, "RuntimeCompanyTextCaption2", companyTexts.RuntimeCompanyTextCaption2)
                    TableMaster.SetValue(0, "RuntimeCompanyTextDescription1", companyTexts.RuntimeCompanyTextDescription1)
                    TableMaster.SetValue(0, "RuntimeCompanyTextDescription2", companyTexts.RuntimeCompanyTextDescription2)
                    TableMaster.SetValue(0, "RuntimeCompanyPictureDocumentId1", companyTexts.RuntimeCompanyPictureDocumentId1)
                End If
                ' The title is the long item text for the document's BOID, a space, then the
                ' document number. For example, a text of "Invoice" and number "1001" give
                ' "Invoice 1001".
                TableMaster.SetValue(0, "Runtime_TitleAndNumber", Nortavex.ContainerFactory.GetItem(Of OblaTec.BW2Browser.IBusinessItemTextService)(Nothing) _
                                                                                  .GetText(CInt(TableMaster.GetValue(0, "SalesDocument_BOID")), BW2Browser.ItemCacheFormat.Long, m_RE.LanguageNumber) _
                                                      & " " & TableMaster.GetValueAsString(0, "SalesDocument_Number"))

            End If

        End Sub

        ''' <summary>
        ''' Return Optional the CompanyTextCode for runtime columns RuntimeCompanyTextDescription1
        ''' </summary>
        Public Overridable ReadOnly Property CompanyTextCode As String
            Get
                ' Nothing means no specific code; the value is passed to LoadTexts unchanged.
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty string when the master table has no rows. Otherwise it returns the
        ''' letter salutation for the document's account and contact, in the language id converted
        ''' from the engine's language number.
        ''' </summary>
        Public Overridable Function GetSalutation() As String
            Dim salutation As String = ""
            If TableMaster.RowCount > 0 Then
                Dim accountID As Int64 = CLng(TableMaster.GetValue(0, "SalesDocument_Account_ID"))
                Dim accountContactID As Int64 = CLng(TableMaster.GetValue(0, "SalesDocument_AccountContact_ID"))

                salutation = CType(Me.ReportEngine.BusinessItem, BusinessSuiteBase).GetLetterSalutation(accountID, accountContactID, False, Nortavex.Business.Common.SalutationType.Letter, Me.ReportEngine.Portal.ConvertLanguageNumberToLanguageId(Me.ReportEngine.LanguageNumber))
            End If
            Return salutation
        End Function

    End Class

    ''' <summary>
    ''' Differs from the base only in the preset SummaryTotalLocation.
    ''' </summary>
    Public Class DataDocumentBaseReportWithOnlyTotalBelow
        Inherits DataDocumentBaseReport

        Public Sub New()
            Me.SummaryTotalLocation = SummaryTotalLocation.TotalBelowOnly
        End Sub
    End Class
    ''' <summary>
    ''' Differs from the base only in the preset SummaryTotalLocation.
    ''' </summary>
    Public Class DataDocumentBaseReportWithSummaryAndTotalBelow
        Inherits DataDocumentBaseReport

        Public Sub New()
            Me.SummaryTotalLocation = SummaryTotalLocation.SummaryWithTotalBelow
        End Sub
    End Class

End Namespace
