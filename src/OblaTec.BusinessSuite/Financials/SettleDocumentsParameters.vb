' Modal dialog that collects the settings for settling documents: a payment date, a company
' financial account and, through it, a financial account, text and optional fixed tax code.
' GetValues is the entry point: it creates the item, sets the minimum payment date and the company
' and document business object IDs, then shows it. OnLayout reads those IDs to fill the account
' list and preselect the default. Choosing an account copies that link's settings into the runtime
' properties through OnPropertyChanged, and the fixed tax code flag decides whether the tax code
' is required and editable. On OK the values come back as a Parameters object, otherwise as
' Nothing.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.Shared
Imports Nortavex.Business

Namespace Financials
    Public Class SettleDocumentsParameters
        Inherits BusinessSuiteBase

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            Properties.Add("Runtime_Payment_Date", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True, PropertyInfo.ContentType.ctNormal, 0)
            ' Holds a CompanyFinancialAccount_ID picked from the strict list built in OnLayout,
            ' not a financial account ID; the linked account is copied to
            ' Runtime_FinancialAccount_ID.
            Properties.Add("Runtime_CompanyFinancialAccount_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0).RequiresValue = True
            Properties.Add("Runtime_FinancialAccount_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0)

            Properties.Add("Runtime_Text", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)

            Properties.Add("Runtime_Company_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_Document_BusinessObject_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0)
            Properties.Add("Runtime_FixedTaxcode_Taxcode_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, PropertyInfo.ContentType.ctNormal, 0).BrowseGUID = Constants.Finance.Objects.TaxCode.Guid
            Properties.Add("Runtime_UseFixedTaxcode", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, True, PropertyInfo.ContentType.ctNormal, 0)

            ' Applies the tax code's required and read-only state for the initial value of
            ' Runtime_UseFixedTaxcode.
            SetRequired()
            SetReadOnly()
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            ' The inner join drops links whose financial account row is missing, so they never
            ' appear in the list.
            Dim tSQL As String = "SELECT CompanyFinancialAccount_ID, CompanyFinancialAccount_FinancialAccount_ID, " & vbCrLf &
                "CompanyFinancialAccount_FixedTaxcode_Taxcode_ID, CompanyFinancialAccount_UseFixedTaxcode, CompanyFinancialAccount_IsDefault" & vbCrLf &
                "FROM terpCompaniesFinancialAccounts" & vbCrLf &
                "INNER JOIN terpFinancialAccounts ON CompanyFinancialAccount_FinancialAccount_ID = FinancialAccount_ID" & vbCrLf &
                "WHERE CompanyFinancialAccount_Company_ID = " & Properties("Runtime_Company_ID").ValueAsInt64 &
                " AND CompanyFinancialAccount_Document_BusinessObject_ID = " & Properties("Runtime_Document_BusinessObject_ID").ValueAsInt64
            Dim t As Tools.Table = Portal.GetTable(tSQL)
            BuildCompanyFinancialAccountListFromTable(t)
        End Sub

        ''' <summary>
        ''' Item text is the cached long text of the financial account, plus " - " and the tax
        ''' code's short text when a fixed tax code is used; for example, account "Bank" with tax
        ''' code "V19" gives "Bank - V19".
        ''' </summary>
        Private Function BuildCompanyFinancialAccountListFromTable(t As Tools.Table) As Tools.ListItems
            Dim defaultCompanyFinancialAccount As Long = 0
            Dim ListItems As New Tools.ListItems(False)
            For i As Integer = 0 To t.RowCount - 1
                Dim companyFinancialAccountID As Long = t.GetValueAsInt64(i, "CompanyFinancialAccount_ID")
                Dim financialAccountId As Long = t.GetValueAsInt64(i, "CompanyFinancialAccount_FinancialAccount_ID")
                Dim fixedTaxcodeId As Long = t.GetValueAsInt64(i, "CompanyFinancialAccount_FixedTaxcode_Taxcode_ID")
                Dim useFixedTaxcode As Boolean = t.GetValueAsBoolean(i, "CompanyFinancialAccount_UseFixedTaxcode")
                Dim isDefault As Boolean = t.GetValueAsBoolean(i, "CompanyFinancialAccount_IsDefault")

                Dim itemText As String = Portal.Cache.GetItemTextLong(financialAccountId)
                If useFixedTaxcode Then
                    itemText += " - " & Portal.Cache.GetItemTextShort(fixedTaxcodeId)
                End If

                ListItems.Add(companyFinancialAccountID, itemText)
                ' If several rows are flagged as default, the last one read wins.
                If isDefault Then
                    defaultCompanyFinancialAccount = companyFinancialAccountID
                End If
            Next
            Properties("Runtime_CompanyFinancialAccount_ID").ListItems = ListItems
            Properties("Runtime_CompanyFinancialAccount_ID").ListStrict = True
            ' Zero means no default row, so nothing is preselected; otherwise the assignment goes
            ' through OnPropertyChanged and loads that link's settings like a user choice.
            If Not defaultCompanyFinancialAccount = 0 Then
                Properties("Runtime_CompanyFinancialAccount_ID").Value = defaultCompanyFinancialAccount
            End If
        End Function

        ''' <summary>
        ''' Value and lower bound are the same date, so the user can only keep it or move it later;
        ''' MinValue takes a string, so the date goes in through CStr and is read back with CDate in
        ''' the OK handler.
        ''' </summary>
        Private Sub SetPaymentDate(paymentDate As DateTime)
            Properties("Runtime_Payment_Date").Value = paymentDate
            Properties("Runtime_Payment_Date").MinValue = CStr(paymentDate)
        End Sub

        Private Sub OnCompanyFinancialAccountChange(companyFinancialAccountId As Long)
            ' A cleared selection (0) leaves the previously copied values in place.
            If Not companyFinancialAccountId = 0 Then
                Dim tSQL As String = "SELECT CompanyFinancialAccount_Text, CompanyFinancialAccount_FixedTaxcode_Taxcode_ID, CompanyFinancialAccount_UseFixedTaxcode, CompanyFinancialAccount_FinancialAccount_ID" & vbCrLf &
                    "FROM terpCompaniesFinancialAccounts " & vbCrLf &
                    "WHERE CompanyFinancialAccount_Company_ID = " & Properties("Runtime_Company_ID").ValueAsInt64 & " AND CompanyFinancialAccount_Document_BusinessObject_ID = " & Properties("Runtime_Document_BusinessObject_ID").ValueAsInt64 & " AND CompanyFinancialAccount_ID = " & companyFinancialAccountId
                Dim t As Tools.Table = Portal.GetTable(tSQL)
                AssignRuntimePropertiesFromCompanyFinancialAccountTable(t)
            End If
        End Sub

        Private Sub AssignRuntimePropertiesFromCompanyFinancialAccountTable(t As Tools.Table)
            ' No matching row leaves all four properties unchanged.
            If t.RowCount = 0 Then Exit Sub
            Properties("Runtime_FinancialAccount_ID").Value = t.GetValueAsInt64(0, "CompanyFinancialAccount_FinancialAccount_ID")
            Properties("Runtime_Text").Value = t.GetValueAsString(0, "CompanyFinancialAccount_Text")
            ' The flag is set before the tax code, so its change handler updates required and
            ' read-only first; the tax code is then taken from the row whatever the flag is.
            Properties("Runtime_UseFixedTaxcode").Value = t.GetValueAsBoolean(0, "CompanyFinancialAccount_UseFixedTaxcode")
            Properties("Runtime_FixedTaxcode_Taxcode_ID").Value = t.GetValueAsInt64(0, "CompanyFinancialAccount_FixedTaxcode_Taxcode_ID")
        End Sub

        Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)
            Select Case e.Name
                Case "Click"
                    Select Case sender.Name
                        Case "ButtonOk"
                            Dim entr As DictionaryEntry
                            Dim bp As BusinessProperty
                            ' The first property with missing data ends the OK by throwing
                            ' BW2DataMissingException with that property's control.
                            For Each entr In Properties
                                bp = entr.Value
                                If bp.IsDataMissing Then
                                    Dim ctrl As Control = bp.FindControl()
                                    Throw New OblaTec.BW2Browser.BusinessObjects.BW2DataMissingException(bp, ctrl, Nothing)
                                End If
                            Next

                            ' Compare >= 0 accepts a date equal to or after the minimum; a date
                            ' one day earlier gives -1, shows the message and leaves the dialog
                            ' open.
                            If DateTime.Compare(CDate(Properties("Runtime_Payment_Date").Value), CDate(Properties("Runtime_Payment_Date").MinValue)) >= 0 Then
                                ' With no financial account copied (0), the click does nothing and
                                ' the dialog stays open.
                                If Not CType(Properties("Runtime_FinancialAccount_ID").Value, Long) = 0 Then
                                    DialogResult = BusinessItem.BW2DialogResult.OK
                                    Hide()
                                End If
                            Else
                                ' The translated text is a format string whose {0} receives the
                                ' minimum date.
                                Dim msg As String = String.Format(Portal.Translation.GetFieldCurrentCaption("InputMinValidationErrorMessage", Nothing), String.Format("{0}", CDate(Properties("Runtime_Payment_Date").MinValue)))
                                MsgBox(msg, "InputRangeValidationErrorMessageTitle", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                                Exit Sub
                            End If

                        Case "ButtonCancel"
                            DialogResult = BusinessItem.BW2DialogResult.Cancel
                            Hide()
                    End Select
            End Select
        End Sub

        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)
            ' Property names are compared case-insensitively.
            If "Runtime_CompanyFinancialAccount_ID".Equals(sender.Name, StringComparison.InvariantCultureIgnoreCase) Then
                OnCompanyFinancialAccountChange(sender.ValueAsInt64)
            End If
            If "Runtime_UseFixedTaxcode".Equals(sender.Name, StringComparison.InvariantCultureIgnoreCase) Then
                ' Turning the flag off clears the tax code before required and read-only are
                ' recomputed, so no old tax code stays behind a read-only field.
                If Not sender.ValueAsBoolean Then
                    Properties("Runtime_FixedTaxcode_Taxcode_ID").Value = Nothing
                End If
                SetRequired()
                SetReadOnly()
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing when the dialog is cancelled or no financial account was chosen, and
        ''' throws InvalidOperationException if the chosen date is earlier than minDate.
        ''' </summary>
        Public Shared Function GetValues(bi As BusinessItem, ByVal companyID As Long, ByVal docBoid As Long, ByVal minDate As Date) As SettleDocumentsParameters.Parameters

            Dim params As SettleDocumentsParameters = CType(bi.CreateItem(Constants.Finance.Objects.SettleDocumentParameters.Guid, False), SettleDocumentsParameters)
            ' Sets the date and its lower bound before the dialog is shown; the company and
            ' document IDs set next are the filters of OnLayout's query.
            params.SetPaymentDate(minDate)
            params.Properties("Runtime_Company_ID").Value = companyID
            params.Properties("Runtime_Document_BusinessObject_ID").Value = docBoid

            Dim rs As BusinessItem.BW2DialogResult = params.ShowDialog()
            Dim result As SettleDocumentsParameters.Parameters = Nothing

            If rs = BusinessItem.BW2DialogResult.OK Then
                If Not CLng(params.Properties("Runtime_FinancialAccount_ID").Value) = 0 Then
                    If DateTime.Compare(CDate(params.Properties("Runtime_Payment_Date").Value), minDate) >= 0 Then
                        result = New SettleDocumentsParameters.Parameters
                        ' .Date drops any time part; for example, a value at 14:30 becomes
                        ' midnight of the same day.
                        result.PaymentDate = CDate(params.Properties("Runtime_Payment_Date").Value).Date
                        result.FinancialAccountId = CType(params.Properties("Runtime_FinancialAccount_ID").Value, Long)
                        result.Text = CType(params.Properties("Runtime_Text").Value, String)
                        If params.Properties("Runtime_UseFixedTaxcode").ValueAsBoolean Then
                            result.FixedTaxcodeId = params.Properties("Runtime_FixedTaxcode_Taxcode_ID").ValueAsInt64
                        Else
                            ' Nothing means "no fixed tax code", which stays distinct from an ID
                            ' of 0.
                            result.FixedTaxcodeId = Nothing
                        End If
                    Else
                        Throw New InvalidOperationException("Selected date is lower than min value!")
                    End If
                End If
            End If
            params.Close()
            Return result
        End Function
        Private Sub SetRequired()
            Properties("Runtime_FixedTaxcode_Taxcode_ID").RequiresValue = Properties("Runtime_UseFixedTaxcode").ValueAsBoolean
        End Sub

        Protected Overrides Sub SetReadOnly()
            MyBase.SetReadOnly()
            ' Adjusted only while the item as a whole is editable and the property exists; the tax
            ' code is then editable exactly when the fixed tax code flag is on.
            If Not [ReadOnly] AndAlso Properties.Exists("Runtime_FixedTaxcode_Taxcode_ID") Then
                Properties("Runtime_FixedTaxcode_Taxcode_ID").ReadOnly = Not Properties("Runtime_UseFixedTaxcode").ValueAsBoolean
            End If
        End Sub

        ''' <summary>
        ''' Result handed back by GetValues.
        ''' </summary>
        Public Class Parameters

            Public Property PaymentDate As Date
            Public Property FinancialAccountId As Long
            Public Property Text As String
            Public Property FixedTaxcodeId As Long?
        End Class
    End Class
End Namespace
