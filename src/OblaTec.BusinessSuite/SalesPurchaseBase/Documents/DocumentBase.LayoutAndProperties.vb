' Handles the layout, property reactions, validation, UI sync and item subtotals of a sales or
' purchase document. Property names are built from Prefix or m_Prefix plus a fixed suffix.
' OnLayout sets up the items grid toolbar and shows deletion details, and OnLayoutComplete picks a
' company and site for new documents. OnPropertyChanged then passes each edit on to addresses,
' currency rates, amounts and read-only state. OnPropertyValidate rejects companies or sites the
' user may not use, and UpdateSums totals a column over the item tree.
Imports System.ComponentModel
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports Nortavex
Imports Nortavex.Business
Namespace SalesPurchaseBase.Documents
  Partial Public MustInherit Class DocumentBase
    Inherits BusinessSuiteBase

#Region "Startup"
    Protected Overrides Sub OnLayout()
      MyBase.OnLayout()
      m_app = Application
      ' The toolbar cell is added only while m_DocumentItemsCell is still negative, so a repeated
      ' layout does not add the menu a second time. Forms without the items tree grid skip this
      ' step.
      If (m_DocumentItemsCell < 0 AndAlso Not Host.Control("TG" & Prefix & "DocumentItems") Is Nothing) Then
        With CType(Host.Control("TG" & Prefix & "DocumentItems"), TreeGrid)
          m_DocumentItemsCell = .ToolBar.AddCell(False)
          .ToolBar.Add(Menus("AddDocumentItems"), False, m_DocumentItemsCell)
          ' Grid editing and the add menu follow the same flag, so a read-only document cannot get
          ' new items through the toolbar either.
          .ReadOnly = DocumentItemsReadOnly
          Menus("AddDocumentItems").Enabled = Not (DocumentItemsReadOnly)
        End With
      End If
      ' A nonzero delete user means the document carries deletion data. The entry is added only
      ' when the cache resolves a name for that ID.
      Dim DeleteUser As Long = Properties(Prefix & "Document_Delete_User_ID").Value
      If DeleteUser <> 0 Then
        Dim DeleteUserName As String = Portal.Cache.GetItemTextMedium(DeleteUser)
        If Not (DeleteUserName = "") Then
          ' The entry text reads as caption, colon, then value. The later reason and date entries
          ' use the same shape.
          Host.AddHistoryEntry("DeleteUser", "" & "" & GetCaptionByKey("*_RecycleBin_User_ID") & "" & ": " & "" & DeleteUserName & "", "msgbox2", 0L, "", False, 0, 0L)
        End If
      End If

      Dim DeleteReason As String = Properties(Prefix & "Document_DeleteReason").Value
      If DeleteReason <> "" Then
        Host.AddHistoryEntry("DeleteReason", "" & "" & GetCaptionByKey("*Document_DeleteReason") & "" & ": " & "" & DeleteReason & "", "msgbox2", 0L, "", False, 0, 0L)
      End If

      Dim DeleteDate As Date = Properties(Prefix & "Document_DateDelete").Value
      ' Comparing with Nothing tests against the default Date, so a document without a delete date
      ' adds no entry. The "D" format gives the long date pattern of the current culture.
      If DeleteDate <> Nothing Then
        Host.AddHistoryEntry("DeleteDate", "" & "" & GetCaptionByKey("*Document_DateDelete") & "" & ": " & "" & DeleteDate.ToString("D") & "", "msgbox2", 0L, "", False, 0, 0L)
      End If
    End Sub

    Protected Overrides Sub OnLayoutComplete()
      MyBase.OnLayoutComplete()

      ' Only new documents that have no company yet get defaults. The sources are tried in order:
      ' the company selector cache, then user settings, then the user's personnel record.
      If Me.ID = 0 AndAlso CLng(Properties(Prefix & "Document_Company_ID").Value) = 0 Then
        Dim CheckCacheSuccess As Boolean = False
        If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
          With KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance
            Dim ucompany As Integer = .CurrentUserCompany
            Dim ucompanysite As Integer = .CurrentUserCompanySite
            ' Both permission checks must pass. Reading the properties back confirms that both
            ' assignments actually held, and if either differs, the next source is used.
            If .DoesUserHaveCompanyPermission(ucompany, Prefix) And .DoesUserHaveCompanySitePermission(ucompanysite, Prefix) Then
              Properties(Prefix & "Document_Company_ID").Value = ucompany
              Properties(Prefix & "Document_CompanySite_ID").Value = ucompanysite
              CheckCacheSuccess = CLng(Properties(Prefix & "Document_Company_ID").Value) = ucompany And CLng(Properties(Prefix & "Document_CompanySite_ID").Value) = ucompanysite
            End If
          End With
        End If
        If Not CheckCacheSuccess Then
          Dim CheckComputer As Boolean = False

          ' A saved site takes precedence, and in that case the saved company is not applied.
          ' Either branch counts as success and skips the personnel defaults.
          If UserSettings.GetLong(Prefix & "Document_CompanySite_ID") <> 0 Then
            Properties(Prefix & "Document_CompanySite_ID").Value = UserSettings.GetLong(Prefix & "Document_CompanySite_ID")
            CheckComputer = True
          ElseIf UserSettings.GetLong(Prefix & "Document_Company_ID") <> 0 Then
            Properties(Prefix & "Document_Company_ID").Value = UserSettings.GetLong(Prefix & "Document_Company_ID")
            CheckComputer = True
          End If
          If Not CheckComputer Then
            ' The personnel site is applied only when a personnel company exists.
            Dim DefaultCompanyID As Long = Portal.User.GetPropertyValue("Personnel_Company_ID")
            If DefaultCompanyID <> 0 Then
              Properties(Prefix & "Document_Company_ID").Value = DefaultCompanyID
              Dim DefaultCompanySiteID As Long = Portal.User.GetPropertyValue("Personnel_CompanySite_ID")
              If DefaultCompanySiteID <> 0 Then
                Properties(Prefix & "Document_CompanySite_ID").Value = DefaultCompanySiteID
              End If
            End If
          End If

        End If
      End If
    End Sub
#End Region

    Protected Overrides Sub OnClose(ByRef cancel As Boolean)
      MyBase.OnClose(cancel)
      ' m_app, set in OnLayout, is released only when the close goes ahead, because a cancelled
      ' close keeps the form alive.
      If Not cancel Then
        m_app = Nothing
      End If
    End Sub

#Region "PropertyChanged"
    Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
      MyBase.OnPropertyChanged(sender, OldValue)
      ' Setting an account makes its address editable. The address name is the account name
      ' without "_Account_ID", so Prefix & "Document_AddressInvoiceTo_Account_ID" maps to Prefix &
      ' "Document_AddressInvoiceTo".
      If Not sender.IsEmpty Then
        If (sender.Name = Prefix & "Document_Account_ID") Then
          Properties(Prefix & "Document_AddressDocumentTo").ReadOnly = False
        End If
        Select Case sender.Name
          Case Prefix & "Document_AddressDocumentCopyTo_Account_ID", Prefix & "Document_AddressInvoiceTo_Account_ID", Prefix & "Document_AddressDeliveryNoteTo_Account_ID"
            Properties(sender.Name.Replace("_Account_ID", "")).ReadOnly = False
        End Select
      End If
      ' This runs for every name ending in "_Account_ID", whether empty or not. The chosen payment
      ' detail is dropped because it may belong to the previous account.
      If (sender.Name.EndsWith("_Account_ID")) Then
        Properties(Prefix & "Document_AccountPaymentDetail_ID").Value = Nothing
        SetDefaultValuesAccountRelated()
        SetAddressDocumentTo(sender, "_Account_ID")
      End If
      ' Clearing an account locks its address again, mirroring the block above.
      If sender.IsEmpty Then
        If (sender.Name = Prefix & "Document_Account_ID") Then
          Properties(Prefix & "Document_AddressDocumentTo").ReadOnly = True
        End If
        Select Case sender.Name
          Case Prefix & "Document_AddressDocumentCopyTo_Account_ID", Prefix & "Document_AddressInvoiceTo_Account_ID", Prefix & "Document_AddressDeliveryNoteTo_Account_ID"
            Properties(sender.Name.Replace("_Account_ID", "")).ReadOnly = True
        End Select
      End If
      If (sender.Name.EndsWith("_AccountContact_ID")) Then
        SetAddressDocumentTo(sender, "_AccountContact_ID")
      End If
      Select Case sender.Name
        Case m_Prefix & "Document_Account_ID"
          SetAccountRelatedProperties()
        Case m_Prefix & "Document_FinancialAccount_ID"
          ' The financial account's currency is read through the cache. It is assigned with
          ' ManagedValue, and the amount cases below call RefreshCurrencies only for changes that
          ' are not managed.
          Dim ID As Long = Portal.Cache.GetItemID(CType(Properties(Prefix & "Document_FinancialAccount_ID").Value, Long), "[{FinancialAccount_Currency_ID}]")
          Properties(Prefix & "Document_FAC_Currency_ID").ManagedValue = ID
          RefreshCurrencies()
        Case m_Prefix & "Document_Input_CurrencyRate"
          RefreshCurrencies()
        Case m_Prefix & "Document_Company_ID"
          ' The currency is captured first, so the input rate can be rebuilt as a cross rate from
          ' that currency to the new company currency. With no prior currency, that rebuild is
          ' skipped.
          Dim OldCurrencyID As Long = CType(Properties(Prefix & "Document_Currency_ID").Value, Long)
          If Not (CompanyId = 0) Then
            With CurrencyCalculatorFactory.Instance
              Properties(Prefix & "Document_CC_Currency_ID").ManagedValue = .GetCompanyCurrency(CompanyId).Id

              ' Without a document date, rates are taken for today.
              Dim ReferenceDate As Date = If(DocumentDate = Nothing, Date.Today, DocumentDate)

              Properties(Prefix & "Document_CC_CurrencyRate").ManagedValue = .GetExchangeRate(CompanyCurrencyId, CompanyId, ReferenceDate)

              SetAccountRelatedProperties()

              If Not OldCurrencyID = 0 Then
                Properties(Prefix & "Document_Input_CurrencyRate").ManagedValue = .GetCrossRate(OldCurrencyID, CompanyCurrencyId, CompanyId, ReferenceDate)
                RefreshCurrencies()
                SetReadOnly()
              End If
              ' The number is renewed after a company change.
              SetAutoNumber()
            End With
          End If
        Case m_Prefix & "Document_CompanySite_ID"
          SetAccountRelatedProperties()
          SetAddressDocumentTo(sender, "_CompanySite_ID")
        Case m_Prefix & "Document_Project_ID"
          SetAccountRelatedProperties()
          SetProjectRelatedProperties()
        Case m_Prefix & "Document_Currency_ID"
          ' A cross rate needs the company, the document currency and the company currency all to
          ' be set. If any is zero, the current rates stay.
          If Not CompanyId = 0 AndAlso Not CurrencyId = 0 AndAlso Not CompanyCurrencyId = 0 Then
            With CurrencyCalculatorFactory.Instance
              Dim ReferenceDate As Date = If(DocumentDate = Nothing, Date.Today, DocumentDate)
              Properties(Prefix & "Document_Input_CurrencyRate").ManagedValue = .GetCrossRate(CurrencyId, CompanyCurrencyId, CompanyId, ReferenceDate)
              RefreshCurrencies()
              SetReadOnly()
            End With
          End If
        ' A new date refreshes both the company currency rate and the input cross rate for that
        ' date.
        Case m_Prefix & "Document_Date"
          If Not CompanyId = 0 AndAlso Not CurrencyId = 0 AndAlso Not CompanyCurrencyId = 0 Then
            With CurrencyCalculatorFactory.Instance
              Dim ReferenceDate As Date = If(DocumentDate = Nothing, Date.Today, DocumentDate)
              Properties(Prefix & "Document_CC_CurrencyRate").ManagedValue = .GetExchangeRate(CompanyCurrencyId, CompanyId, ReferenceDate)
              Properties(Prefix & "Document_Input_CurrencyRate").ManagedValue = .GetCrossRate(CurrencyId, CompanyCurrencyId, CompanyId, ReferenceDate)
              RefreshCurrencies()
            End With
          End If
        Case m_Prefix & "Document_Discount"
          ' Discount updates run only for saved documents.
          If ID <> 0 Then UpdateDiscount(sender, OldValue)
        Case m_Prefix & "Document_AmountTotal"
          ' Amount before tax is total minus tax, rounding difference and rounding correction. For
          ' example, 119.00 − 19.00 − 0.02 − (−0.02) gives 100.00.
          Properties("Runtime_AmountBeforeTax").ManagedValue = CType(Properties(m_Prefix & "Document_AmountTotal").Value, Decimal) - CType(Properties(m_Prefix & "Document_AmountTax").Value, Decimal) - CType(Properties(m_Prefix & "Document_AmountRoundingDiff").Value, Decimal) - CType(Properties(m_Prefix & "Document_AmountRoundingCorrection").Value, Decimal)
          SetReadOnly()
          If Not sender.IsManaged Then RefreshCurrencies()
        Case (m_Prefix & "Document_AmountTax"), (Prefix & "Document_AmountRoundingDiff")
          Properties("Runtime_AmountBeforeTax").ManagedValue = CType(Properties(m_Prefix & "Document_AmountTotal").Value, Decimal) - CType(Properties(m_Prefix & "Document_AmountTax").Value, Decimal) - CType(Properties(m_Prefix & "Document_AmountRoundingDiff").Value, Decimal) - CType(Properties(m_Prefix & "Document_AmountRoundingCorrection").Value, Decimal)
          SetReadOnly()
          If Not sender.IsManaged Then RefreshCurrencies()
        Case m_Prefix & "DocumentItem_AmountTax", m_Prefix & "DocumentItem_Amount"
          If Not sender.IsManaged Then RefreshCurrencies()
        Case Prefix & "Document_AmountRoundingCorrection"
          ' An unsaved document shifts the total in memory by the change in correction: old 0, new
          ' 0.05 and total 100.00 give 100.05. A saved document writes the correction and
          ' recalculates amounts in one transaction script.
          If ID = 0 Then
            Dim NewCorrection As Decimal = CType(Properties(Prefix & "Document_AmountRoundingCorrection").Value, Decimal)
            Dim OldCorrection As Decimal = CType(OldValue, Decimal)
            Properties(m_Prefix & "Document_AmountTotal").ManagedValue = CType(Properties(m_Prefix & "Document_AmountTotal").ManagedValue, Decimal) + NewCorrection - OldCorrection
          Else
            Dim s As DBScript = Portal.CreateDBScript
            s.AddBeginTransaction()
            s.AddCommitAllTransactionsOnExecute()
            s.AddSQL("UPDATE terp" & Prefix & "Documents SET " & Prefix & "Document_AmountRoundingCorrection=" & sender.GetValueSQL(True, DateFormat.GeneralDate) & " WHERE " & Prefix & "Document_ID=" & Me.ID)
            RefreshAmounts(s, Prefix, Me.ID)
            s.Execute()
          End If
        Case (m_Prefix & "Document_AddressDocumentCopyTo_Account_ID"), (m_Prefix & "Document_AddressInvoiceTo_Account_ID"), (m_Prefix & "Document_AddressDeliveryNoteTo_Account_ID")
          'do nothing
        Case Prefix & "Document_BankAccount_ID"
          ' The items' financial account comes from the selected bank account's record.
          If Properties.Exists(Prefix & "DocumentItem_FinancialAccount_ID") Then
            If (sender.IsEmpty) Then
              Properties(Prefix & "DocumentItem_FinancialAccount_ID").ManagedValue = Nothing
            Else
              Properties(Prefix & "DocumentItem_FinancialAccount_ID").ManagedValue = CLng(GetSQLValue("SELECT BankAccount_FinancialAccount_ID FROM terpBankAccounts WHERE BankAccount_ID=" & sender.GetValueSQL(True, DateFormat.GeneralDate)))
              ' If the bank account has none and the form is visible, the user is told, and only a
              ' Yes answer opens the bank account. The selection is then cleared either way.
              If Visible AndAlso Properties(Prefix & "DocumentItem_FinancialAccount_ID").IsEmpty Then
                Select Case MsgBox("BankAccountIncomplete", "BankAccount_FinancialAccount_ID", MessageBoxStyle.Question, MessageBoxButtonStyle.OKOnly, Nothing, "")
                  Case MessageBoxButton.Yes
                    OpenItem(CLng(sender.Value), OpenStyle.Normal, Nothing).Show()
                End Select
                sender.Value = Nothing
              End If
            End If
          End If
          ' When a payment detail and a bank account are both set, the detail is kept only if it
          ' is an active detail of the current account.
          If Properties.Exists(Prefix & "Document_AccountPaymentDetail_ID") AndAlso Not CType(Properties(Prefix & "Document_AccountPaymentDetail_ID").Value, Long) = 0 _
            AndAlso Not CType(sender.Value, Long) = 0 _
            AndAlso GetTable("SELECT 1 FROM terpAccountsPaymentDetails WHERE AccountPaymentDetail_ID=" & CType(Properties(Prefix & "Document_AccountPaymentDetail_ID").Value, Long) & " AND AccountPaymentDetail_Account_ID=" & AccountId & " AND AccountPaymentDetail_Active = 1").RowCount < 1 Then
            Properties(Prefix & "Document_AccountPaymentDetail_ID").Value = Nothing
          End If
        Case Prefix & "DocumentItem_FinancialAccount_ID"
          ' The rate is chosen in order of match. Base currency gives 1, and the document, company
          ' or document FAC currency reuses its stored rate. Any other nonzero currency is looked
          ' up for the reference date, and a zero currency keeps 1.
          Dim NewFAC_Currency_ID As Long = Portal.Cache.GetItemID(CLng(sender.Value), "[{FinancialAccount_Currency_ID}]")
          Dim NewFAC_CurrencyRate As Decimal = 1
          If NewFAC_Currency_ID = CurrencyCalculatorFactory.Instance.BaseCurrency.Id Then
            NewFAC_CurrencyRate = 1
          ElseIf NewFAC_Currency_ID = CurrencyId Then
            NewFAC_CurrencyRate = CType(Properties(Prefix & "Document_CurrencyRate").Value, Decimal)
          ElseIf NewFAC_Currency_ID = CompanyCurrencyId Then
            NewFAC_CurrencyRate = CType(Properties(Prefix & "Document_CC_CurrencyRate").Value, Decimal)
          ElseIf NewFAC_Currency_ID = CType(Properties(Prefix & "Document_FAC_Currency_ID").Value, Long) Then
            NewFAC_CurrencyRate = CType(Properties(Prefix & "Document_FAC_CurrencyRate").Value, Decimal)
          ElseIf Not NewFAC_Currency_ID = 0 Then
            Dim ReferenceDate As Date = If(DocumentDate = Nothing, Date.Today, DocumentDate)
            NewFAC_CurrencyRate = CurrencyCalculatorFactory.Instance.GetExchangeRate(NewFAC_Currency_ID, CompanyId, ReferenceDate)
          End If
          Properties(Prefix & "DocumentItem_FAC_Currency_ID").ManagedValue = NewFAC_Currency_ID
          Properties(Prefix & "DocumentItem_FAC_CurrencyRate").ManagedValue = NewFAC_CurrencyRate
          RefreshCurrencies()

        Case Prefix & "Document_Number"
          ' Once a saved document has a managed number, its company is locked.
          If Properties(Prefix & "Document_Number").ContentType = PropertyInfo.ContentType.ctManagedValue AndAlso Not ID = 0 Then

            Properties(Prefix & "Document_Company_ID").ReadOnly = True

          End If
      End Select
    End Sub
#End Region

#Region "PropertyValidate"

    Protected Overrides Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
      MyBase.OnPropertyValidate(sender, NewValue, cancel)

      Select Case sender.Name
        Case Prefix & "Document_Company_ID"
          Dim NewCompanyID As Long = NewValue
          ' The user's own personnel company and zero pass without a query. For any other company,
          ' the role-filtered SQL template must return its ID, and a zero result throws, which
          ' rejects the new value.
          If (NewCompanyID <> 0) AndAlso (NewCompanyID <> CType(Portal.User.GetPropertyValue("Personnel_Company_ID"), Long)) AndAlso (CType(Portal.GetSQLValue(ReplaceSQL("SELECT Company_ID FROM terpCompanies WHERE Company_ID = " & NewCompanyID & " AND ([{SQLTemplate.Company.WhereAllowROLE(ROLE=" & Prefix & ")}])", False, Nothing, False)), Long) = 0) Then
            Dim msg As New LocalizableMessage("NoCompanyPermission", "You need [{Role}] company permission to process this action")
            msg.SetString("Role", GetCaptionByKey(Prefix))
            Throw New BW2InvalidDataException(sender, sender.FindControl, Nothing, LocalizableMessageTranslator.Translate(msg))
          End If
        Case Prefix & "Document_CompanySite_ID"
          Dim NewCompanySiteID As Long = NewValue
          ' Same rule for sites: the site is checked through its company with the site role
          ' template.
          If (NewCompanySiteID <> 0) AndAlso (NewCompanySiteID <> CType(Portal.User.GetPropertyValue("Personnel_CompanySite_ID"), Long)) AndAlso (CType(Portal.GetSQLValue(ReplaceSQL("SELECT CompanySite_ID FROM terpCompanies JOIN terpCompaniesSites ON Company_ID = CompanySite_Company_ID WHERE CompanySite_ID = " & NewCompanySiteID & " AND ([{SQLTemplate.CompanySite.WhereAllowROLE(ROLE=" & Prefix & ")}])", False, Nothing, False)), Long) = 0) Then
            Dim msg As New LocalizableMessage("NoCompanyPermission", "You need [{Role}] company permission to process this action")
            msg.SetString("Role", GetCaptionByKey(Prefix))
            Throw New BW2InvalidDataException(sender, sender.FindControl, Nothing, LocalizableMessageTranslator.Translate(msg))
          End If
        Case Prefix & "Document_Date"
          ' The time part is dropped so document dates hold calendar days only. A default date is
          ' left unchanged.
          If Not (NewValue Is Nothing) Then
            Dim NewDate As Date = NewValue
            If (NewDate > Nothing) Then NewValue = NewDate.Date
          End If
      End Select
    End Sub

#End Region

#Region "Synchronize"
    Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessProperty)
      ' A status change can alter which fields are editable, so read-only state is recalculated
      ' before the base sync.
      If Not (reason Is Nothing) AndAlso reason.Name = Prefix & "Document_Status_Dimension_ID" Then
        SetReadOnly()
      End If
      MyBase.OnSyncUIState(reason)
    End Sub
#End Region

#Region "Functions"
    ''' <summary>
    ''' Returns the sum of column cn over the included items below parentID, and writes each group's
    ''' subtotal into that group's own row. A parentID of 0 stands for the root, which is neither
    ''' checked for IncludeInSum nor written.
    ''' </summary>
    Protected Shared Function UpdateSums(ByVal h As Tools.HierarchicalTableTool, ByVal prefix As String, ByVal parentID As Long, ByVal cn As String) As Decimal
      ' An excluded item contributes 0 along with everything beneath it.
      If parentID <> 0 AndAlso Not CType(h.LookupValue(parentID, prefix & "DocumentItem_IncludeInSum"), Boolean) Then Return 0
      Dim ChildIDs() As Long = h.CollectChildrenExclusive(New Long() {parentID})
      ' An item without children is a leaf, so its own value is its sum.
      If ChildIDs.Length = 0 Then
        If CType(h.LookupValue(parentID, prefix & "DocumentItem_IncludeInSum"), Boolean) Then
          Return CType(h.LookupValue(parentID, cn), Decimal)
        Else
          Return 0
        End If
      End If
      ' Example: group A with child B=10, excluded child C=5 and subgroup D holding E=3. D is set
      ' to 3, A is set to 13, and 13 is returned.
      Dim tot As Decimal = 0
      For i As Integer = 0 To ChildIDs.GetUpperBound(0)
        If CType(h.LookupValue(ChildIDs(i), prefix & "DocumentItem_IncludeInSum"), Boolean) Then
          tot += UpdateSums(h, prefix, ChildIDs(i), cn)
        End If
      Next
      If Not parentID = 0 Then
        h.SetValue(parentID, cn, tot)
      End If
      Return tot
    End Function
#End Region
  End Class
End Namespace
