' Decides which parts of a sales or purchase document can be edited, and fills in its default
' values. SetReadOnly lets the base class decide first. It then locks the whole document when the
' edit status is not Editing, Checking or Delivering, or when the company is inactive. Otherwise
' it locks header fields once accounting-relevant lines exist, asking HasPositions, whose count is
' cached in positionCalculatedCount and cleared by ResetHasPositions just before use.
' SetAccountRelatedProperties applies settings-based report and delivery defaults, then takes
' currency, bank, payment, shipping, tax, discount and address defaults from the account row first
' and the company row second. UpdateDiscount pushes a header discount down to the lines in one
' transaction, while SetDateDue and SetAutoNumber derive the due date and the document number.
Imports System.Threading
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports BW2.Clients
Imports Nortavex.Business
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls

Namespace SalesPurchaseBase.Documents

    Partial Public MustInherit Class DocumentBase
        Inherits BusinessSuiteBase

#Region "Fields"
#End Region

#Region "Overridables"
        ''' <summary>
        ''' Sets the ReadOnly property
        ''' </summary>
        Protected Overrides Sub SetReadOnly()
            ' Clearing ReadOnly first means the flag ends up reflecting only the base call and the
            ' checks below, not a value left over from an earlier call; all field rules run only
            ' if the base left the document editable.
            Me.ReadOnly = False
            MyBase.SetReadOnly()
            If Not Me.ReadOnly Then
                ' locked is True when the status dimension is InDebtor or Closed; it only feeds
                ' the AddDocumentItems menu further down.
                Dim documentStatusDimension As Long = Properties(m_Prefix & "Document_Status_Dimension_ID").ValueAsInt64
                Dim locked As Boolean = documentStatusDimension = OblaTec.BusinessSuite.Sales.Documents.DocumentBase.DocumentStatus.ID.InDebtor OrElse documentStatusDimension = OblaTec.BusinessSuite.Sales.Documents.DocumentBase.DocumentStatus.ID.Closed
                'Se já enviado ou finalizado
                Dim editStatus As Long = CLng(Properties(m_Prefix & "Document_Edit_Status_Dimension_ID").Value)
                ' Any edit status other than these three makes the whole document read-only and
                ' returns at once, so the grid and per-field flags below keep whatever state they
                ' had before.
                If editStatus <> DocumentEditStatus.ID.Editing _
                        AndAlso editStatus <> DocumentEditStatus.ID.Checking _
                        AndAlso editStatus <> DocumentEditStatus.ID.Delivering Then
                    Me.ReadOnly = True
                    Return
                End If

                ' Se empresa inativa, documento não pode mais ser editado.
                If ID <> 0 AndAlso CompanyId <> 0 Then
                    ' This check runs only for a saved document (ID non-zero) that has a company;
                    ' new documents and documents without a company skip it.
                    Dim CompanyActive As Boolean = False
                    Try
                        CompanyActive = Portal.Cache.GetItemBoolean(CompanyId, "[{Company_Active}]")
                    Catch ex As Exception
                        ' A failed lookup sets CompanyActive True, so the check just below does
                        ' not make the document read-only.
                        Portal.Trace.Log(ex, "Failed to check company activity property from cache")
                        ' Do not check company activity in this case.
                        CompanyActive = True
                    End Try
                    ' An inactive company locks the document and returns before menus, grid and
                    ' field flags are touched.
                    If Not CompanyActive Then
                        Me.ReadOnly = True
                        Return
                    End If
                End If

                'Menus setzen
                If Me.Menus.KeyExists("AddDocumentItems") Then
                    ' ReadOnly is always False at this point, so the menu is disabled exactly when
                    ' the status dimension is InDebtor or Closed.
                    Me.Menus("AddDocumentItems").Enabled = Not Me.ReadOnly AndAlso Not locked AndAlso documentStatusDimension <> OblaTec.BusinessSuite.Sales.Documents.DocumentBase.DocumentStatus.ID.Closed 'S84612: Locked Days of Service can be modified
                End If

                'Sublisten sperren
                If Me.Visible Then
                    ' Sales documents show their lines in TGSalesDocumentItems and other documents
                    ' in TGPositions; the grid is only touched when the form is visible and the
                    ' control exists, and its lock comes from DocumentItemsReadOnly.
                    Dim gridName As String = ""
                    If Me.IsSalesPrefix Then
                        gridName = "TGSalesDocumentItems"
                    Else
                        gridName = "TGPositions"
                    End If
                    If Me.Host.Control(gridName) IsNot Nothing Then CType(Me.Host.Control(gridName), TreeGrid).ReadOnly = DocumentItemsReadOnly
                End If

                ' The cached count is set to -1 so that HasPositions queries the database on this
                ' call instead of reusing a count from an earlier call; HasPositions then stores
                ' the fresh count.
                ResetHasPositions()
                Dim hasPositions2 As Boolean = HasPositions
                ' Once the document has open lines or accounting-relevant lines, language, tax
                ' code, currency, price group and discount are locked.
                Properties(m_Prefix & "Document_Language_Dimension_ID").ReadOnly = hasPositions2
                ' Account, company and site are locked only when lines exist and the field already
                ' holds a value, so an empty one can still be filled in after lines were added.
                Properties(m_Prefix & "Document_Account_ID").ReadOnly = hasPositions2 AndAlso Not Properties(m_Prefix & "Document_Account_ID").IsEmpty
                Properties(m_Prefix & "Document_Company_ID").ReadOnly = hasPositions2 AndAlso Not Properties(m_Prefix & "Document_Company_ID").IsEmpty
                Properties(m_Prefix & "Document_CompanySite_ID").ReadOnly = hasPositions2 AndAlso Not Properties(m_Prefix & "Document_CompanySite_ID").IsEmpty
                Properties(m_Prefix & "Document_Taxcode_ID").ReadOnly = hasPositions2
                Properties(m_Prefix & "Document_Currency_ID").ReadOnly = hasPositions2
                ' The input currency rate is also locked, even with no lines, when
                ' Document_CC_Currency_ID equals Document_Currency_ID; for example both 7 gives
                ' ReadOnly True.
                Properties(m_Prefix & "Document_Input_CurrencyRate").ReadOnly = hasPositions2 OrElse CLng(Properties(m_Prefix & "Document_CC_Currency_ID").Value) = CLng(Properties(m_Prefix & "Document_Currency_ID").Value)
                Properties(m_Prefix & "Document_PrizeGroup_Dimension_ID").ReadOnly = hasPositions2
                Properties(m_Prefix & "Document_Discount").ReadOnly = hasPositions2

                ' The controlling fields (project, cost unit, profit center, business unit,
                ' controlling personnel) follow the same rule: locked as soon as lines exist.
                Properties(m_Prefix & "Document_Project_ID").ReadOnly = hasPositions2
                Properties(m_Prefix & "Document_CostUnit_ID").ReadOnly = hasPositions2
                Properties(m_Prefix & "Document_ProfitCenter_Dimension_ID").ReadOnly = hasPositions2
                Properties(m_Prefix & "Document_BusinessUnit_Dimension_ID").ReadOnly = hasPositions2
                Properties(m_Prefix & "Document_Controlling_Personnel_ID").ReadOnly = hasPositions2

                ' Each address text field is editable only when its matching account property has
                ' a value; the main document address follows Document_Account_ID.
                Properties(m_Prefix & "Document_AddressDocumentTo").ReadOnly = Properties(m_Prefix & "Document_Account_ID").IsEmpty
                Properties(m_Prefix & "Document_AddressDocumentCopyTo").ReadOnly = Properties(m_Prefix & "Document_AddressDocumentCopyTo_Account_ID").IsEmpty
                Properties(m_Prefix & "Document_AddressInvoiceTo").ReadOnly = Properties(m_Prefix & "Document_AddressInvoiceTo_Account_ID").IsEmpty
                Properties(m_Prefix & "Document_AddressDeliveryNoteTo").ReadOnly = Properties(m_Prefix & "Document_AddressDeliveryNoteTo_Account_ID").IsEmpty

                ' SetAutoNumber draws managed numbers from a range filtered by company ID; here a
                ' saved document with a managed number keeps its company fixed whether or not it
                ' has lines.
                If Properties(m_Prefix & "Document_Number").ContentType = PropertyInfo.ContentType.ctManagedValue AndAlso ID <> 0 Then
                    Properties(m_Prefix & "Document_Company_ID").ReadOnly = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' -1 marks the count as not computed; Interlocked makes the write atomic for other threads
        ''' reading positionCalculatedCount.
        ''' </summary>
        Private Sub ResetHasPositions()
            Interlocked.Exchange(positionCalculatedCount, -1)
        End Sub
        ''' <summary>
        ''' Checks in order: an unsaved document has no positions and never queries; open lines mean
        ''' True; a cached count of 0 or more is reused; only otherwise is the database counted.
        ''' </summary>
        Protected Overridable ReadOnly Property HasPositions As Boolean
            Get
                If ID = 0 Then
                    Return False
                End If
                ' if open positions, then a delivery has already been created for this document
                ' therefore header fields cannot be editable (especially account or company)
                If m_OpenLines > 0 Then
                    Return True
                End If

                ' The field is read once into a local, so the test and the result use the same
                ' value even if another thread resets the cache in between.
                Dim CalculatedValue As Integer = positionCalculatedCount
                If CalculatedValue >= 0 Then
                    Return CalculatedValue > 0
                End If
                ' Only lines whose business object ID belongs to the sales or purchase
                ' AccountingRelevantLines group are counted, picked by IsSalesPrefix.
                Dim groupInfo As Nortavex.Business.Constants.BusinessObjectGroupInfo = Nothing
                If IsSalesPrefix Then
                    groupInfo = Nortavex.Business.Constants.Sales.Groups.AccountingRelevantLines
                Else
                    groupInfo = Nortavex.Business.Constants.Purchase.Groups.AccountingRelevantLines
                End If
                ' Example: Prefix Sales and ID 42 count rows of terpSalesDocumentsItems where
                ' SalesDocumentItem_SalesDocument_ID = 42 and SalesDocumentItem_BOID is one of the
                ' comma-joined group member IDs.
                Dim sql As String = String.Format("SELECT COUNT(1) AS TotalAmountRelevantLines
FROM terp{0}DocumentsItems
WHERE {1}DocumentItem_{2}Document_ID = {3}
AND {4}DocumentItem_BOID IN ({5})", Prefix, Prefix, Prefix, ID, Prefix, String.Join(",", groupInfo.MemberIds))
                ' The count is stored even when it is 0, so a document without relevant lines is
                ' also answered from the cache until ResetHasPositions clears it.
                CalculatedValue = CInt(Portal.GetTableNoCacheUpdate(sql).GetValue(0, 0))
                Interlocked.Exchange(positionCalculatedCount, CalculatedValue)
                Return CalculatedValue > 0
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Stellt vorausfüllbare Properties nach dem Anlegen des Dokumentes ein 
        ''' (wenn nicht bereits durch das Property entstanden, evtl. abhängig von anderen).
        ''' </summary>
        ''' <remarks>Auch können (externe) Prozeduren ausgeführt werden um nicht entstehende
        ''' Werte zu suchen, interne Verknüpfungen oder Berechnungen durchzuführen.
        ''' </remarks>
        Protected Overridable Sub SetDefaultValues()
            ' The base implementation only runs the account-related default hook; derived classes
            ' override it to add more defaults.
            SetDefaultValuesAccountRelated()
        End Sub

        ''' <summary>
        ''' Empty hook, called both from SetDefaultValues and at the start of
        ''' SetAccountRelatedProperties, so an override runs on both paths.
        ''' </summary>
        Protected Overridable Sub SetDefaultValuesAccountRelated()

        End Sub

        ''' <summary>
        ''' After this item is filled from another business item, the account-dependent defaults are
        ''' applied again using the copied account, company and site.
        ''' </summary>
        Protected Overrides Sub OnAfterCopyFrom(ByVal bi As BusinessItem)
            SetAccountRelatedProperties()
        End Sub

        ''' <summary>
        ''' Copies cost unit, profit center, business unit and controlling personnel from the
        ''' selected project. Any exception is logged and not rethrown, so fields assigned before it
        ''' keep their new values.
        ''' </summary>
        Protected Overridable Sub SetProjectRelatedProperties()
            Try
                If Not Properties(Prefix & "Document_Project_ID").IsEmpty Then
                    ' The four values are written through Value rather than ManagedValue, and only
                    ' when a project is selected; an empty project leaves the fields untouched.
                    Dim tbl As Table = GetTable("SELECT Project_CostUnit_ID, Project_ProfitCenter_Dimension_ID, Project_BusinessUnit_Dimension_ID, Project_Controlling_Personnel_ID, Project_Input_CurrencyRate FROM terpProjects WHERE Project_ID=" & CLng(Properties(Prefix & "Document_Project_ID").Value))
                    Properties(Prefix & "Document_CostUnit_ID").Value = CLng(tbl.GetValue(0, "Project_CostUnit_ID"))
                    Properties(Prefix & "Document_ProfitCenter_Dimension_ID").Value = CLng(tbl.GetValue(0, "Project_ProfitCenter_Dimension_ID"))
                    Properties(Prefix & "Document_BusinessUnit_Dimension_ID").Value = CLng(tbl.GetValue(0, "Project_BusinessUnit_Dimension_ID"))
                    Properties(Prefix & "Document_Controlling_Personnel_ID").Value = CLng(tbl.GetValue(0, "Project_Controlling_Personnel_ID"))
                End If
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub

        ''' <summary>
        ''' Runs the hook, then the settings-based defaults, then the database lookups; the last
        ''' step is skipped entirely when SuppressSubRequests is set.
        ''' </summary>
        Protected Overridable Sub SetAccountRelatedProperties()
            SetDefaultValuesAccountRelated()
            Dim currentAccountId As Long = AccountId
            Dim currentCompanyId As Long = CompanyId
            Dim currentCompanySiteId As Long = CompanySiteId
            ' Document settings are resolved from the business object type together with the
            ' current account, company and site, and supply report, payment-part report and
            ' delivery type.
            Dim settings As Nortavex.Business.SalesPurchase.DocumentSettings = New Nortavex.Business.SalesPurchase.DocumentSettingsLoader(Portal).Load(UniqueId.Boid, currentAccountId, currentCompanyId, currentCompanySiteId)
            Dim defaultValues As New Dictionary(Of String, Long) From {
                {m_Prefix & "Document_Report_ID", settings.ReportId},
                {m_Prefix & "Document_DepSlip_Report_ID", settings.PaymentPartReportId},
                {m_Prefix & "Document_InvoiceDeliveryType_Dimension_ID", settings.DeliveryTypeId}
            }
            ' Only keys that exist on this document are assigned, so a document type without one
            ' of these properties is skipped rather than failing.
            For Each entry As KeyValuePair(Of String, Long) In defaultValues
                If Properties.Exists(entry.Key) Then
                    Properties(entry.Key).ManagedValue = entry.Value
                End If
            Next

            If Not SuppressSubRequests Then
                ' Both queries go out in one GetTables call; the company query returns sales and
                ' purchase columns alike, and m_Prefix picks the matching set when reading.
                Dim sqls As New List(Of String) From {
                    "SELECT Company_Sales_Currency_ID, Company_Sales_FinancialAccount_ID, Company_Sales_PaymentCondition_ID, Company_Sales_Shipping_Dimension_ID, Company_Sales_ShippingCondition_Dimension_ID, Company_Sales_PrizeGroup_Dimension_ID
                    , Company_Purchase_Currency_ID, Company_Purchase_FinancialAccount_ID, Company_Purchase_PaymentCondition_ID, Company_Purchase_Shipping_Dimension_ID, Company_Purchase_ShippingCondition_Dimension_ID, Company_Purchase_PrizeGroup_Dimension_ID FROM terpCompanies WHERE Company_ID=" & currentCompanyId,
                    "SELECT Project_Currency_ID FROM terpProjects WHERE Project_ID=" & Properties(Prefix & "Document_Project_ID").GetValueSQL(True, DateFormat.GeneralDate)
                }
                Dim tables As Table() = GetTables(sqls.ToArray())
                Dim companyTable As Table = tables(0)
                Dim projectTable As Table = tables(1)
                ' These flags guard every companyTable and projectTable read below, so GetValue(0,
                ' ...) is only called on a table that has a row.
                Dim hasProject As Boolean = projectTable IsNot Nothing AndAlso projectTable.RowCount > 0
                Dim hasCompany As Boolean = companyTable IsNot Nothing AndAlso companyTable.RowCount > 0

                ' With an account, currency precedence is project (not for purchase documents),
                ' then account, then company. Example: a sales document with project currency 0
                ' and account sales currency 3 gets 3.
                If currentAccountId <> 0 AndAlso AccountTable IsNot Nothing Then
                    If hasProject AndAlso m_Prefix <> "Purchase" AndAlso CLng(projectTable.GetValue(0, "Project_Currency_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_Currency_ID").ManagedValue = CLng(projectTable.GetValue(0, "Project_Currency_ID"))
                    ElseIf CLng(AccountTable.GetValue(0, "Account_" & m_Prefix & "_Currency_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_Currency_ID").ManagedValue = CLng(AccountTable.GetValue(0, "Account_" & m_Prefix & "_Currency_ID"))
                    ElseIf hasCompany AndAlso CLng(companyTable.GetValue(0, "Company_" & m_Prefix & "_Currency_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_Currency_ID").ManagedValue = CLng(companyTable.GetValue(0, "Company_" & m_Prefix & "_Currency_ID"))
                    End If

                    ' Language is only overwritten when the account has one; otherwise the current
                    ' value stays.
                    If CLng(AccountTable.GetValue(0, "Account_Language_Dimension_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_Language_Dimension_ID").ManagedValue = AccountTable.GetValue(0, "Account_Language_Dimension_ID")
                    End If

                    ' The bank account default comes from account, site or company; see
                    ' GetDefaultBankAccount.
                    SetDefaultBankAccount(hasCompany)

                    ' Financial account, payment condition, shipping and shipping condition all
                    ' take the account value if non-zero, else the company value, else keep the
                    ' current value.
                    If CLng(AccountTable.GetValue(0, "Account_" & m_Prefix & "_FinancialAccount_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_FinancialAccount_ID").ManagedValue = CLng(AccountTable.GetValue(0, "Account_" & m_Prefix & "_FinancialAccount_ID"))
                    ElseIf hasCompany AndAlso CLng(companyTable.GetValue(0, "Company_" & m_Prefix & "_FinancialAccount_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_FinancialAccount_ID").ManagedValue = CLng(companyTable.GetValue(0, "Company_" & m_Prefix & "_FinancialAccount_ID"))
                    End If

                    If CLng(AccountTable.GetValue(0, "Account_" & m_Prefix & "_PaymentCondition_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_PaymentCondition_ID").ManagedValue = CLng(AccountTable.GetValue(0, "Account_" & m_Prefix & "_PaymentCondition_ID"))
                    ElseIf hasCompany AndAlso CLng(companyTable.GetValue(0, "Company_" & m_Prefix & "_PaymentCondition_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_PaymentCondition_ID").ManagedValue = CLng(companyTable.GetValue(0, "Company_" & m_Prefix & "_PaymentCondition_ID"))
                    End If

                    If CLng(AccountTable.GetValue(0, "Account_" & m_Prefix & "_Shipping_Dimension_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_Shipping_Dimension_ID").ManagedValue = CLng(AccountTable.GetValue(0, "Account_" & m_Prefix & "_Shipping_Dimension_ID"))
                    ElseIf hasCompany AndAlso CLng(companyTable.GetValue(0, "Company_" & m_Prefix & "_Shipping_Dimension_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_Shipping_Dimension_ID").ManagedValue = CLng(companyTable.GetValue(0, "Company_" & m_Prefix & "_Shipping_Dimension_ID"))
                    End If

                    If CLng(AccountTable.GetValue(0, "Account_" & m_Prefix & "_ShippingCondition_Dimension_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_ShippingCondition_Dimension_ID").ManagedValue = CLng(AccountTable.GetValue(0, "Account_" & m_Prefix & "_ShippingCondition_Dimension_ID"))
                    ElseIf hasCompany AndAlso CLng(companyTable.GetValue(0, "Company_" & m_Prefix & "_ShippingCondition_Dimension_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_ShippingCondition_Dimension_ID").ManagedValue = CLng(companyTable.GetValue(0, "Company_" & m_Prefix & "_ShippingCondition_Dimension_ID"))
                    End If

                    ' Unlike the fields above, tax code, invoice-to and delivery-to accounts are
                    ' cleared when the account has none, so changing the account never keeps the
                    ' previous account's values.
                    If CLng(AccountTable.GetValue(0, "Account_" & m_Prefix & "_Taxcode_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_Taxcode_ID").ManagedValue = CLng(AccountTable.GetValue(0, "Account_" & m_Prefix & "_Taxcode_ID"))
                    Else
                        Properties(m_Prefix & "Document_Taxcode_ID").ManagedValue = Nothing
                    End If

                    ' A zero account discount leaves the existing document discount in place
                    ' instead of resetting it.
                    If CDec(AccountTable.GetValue(0, "Account_" & m_Prefix & "_Discount")) <> 0D Then
                        Properties(m_Prefix & "Document_Discount").ManagedValue = CDec(AccountTable.GetValue(0, "Account_" & m_Prefix & "_Discount"))
                    End If

                    If CLng(AccountTable.GetValue(0, "Account_" & m_Prefix & "_Invoice_Account_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_AddressInvoiceTo_Account_ID").ManagedValue = CLng(AccountTable.GetValue(0, "Account_" & m_Prefix & "_Invoice_Account_ID"))
                    Else
                        Properties(m_Prefix & "Document_AddressInvoiceTo_Account_ID").ManagedValue = Nothing
                    End If

                    If CLng(AccountTable.GetValue(0, "Account_" & m_Prefix & "_Delivery_Account_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_AddressDeliveryNoteTo_Account_ID").ManagedValue = CLng(AccountTable.GetValue(0, "Account_" & m_Prefix & "_Delivery_Account_ID"))
                    Else
                        Properties(m_Prefix & "Document_AddressDeliveryNoteTo_Account_ID").ManagedValue = Nothing
                    End If
                Else
                    ' Without an account only bank and currency are set; here the project currency
                    ' comes first for purchase documents as well, then the company currency.
                    SetDefaultBankAccount(hasCompany)
                    If hasProject AndAlso CLng(projectTable.GetValue(0, "Project_Currency_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_Currency_ID").ManagedValue = CLng(projectTable.GetValue(0, "Project_Currency_ID"))
                    ElseIf hasCompany AndAlso CLng(companyTable.GetValue(0, "Company_" & m_Prefix & "_Currency_ID")) <> 0 Then
                        Properties(m_Prefix & "Document_Currency_ID").ManagedValue = CLng(companyTable.GetValue(0, "Company_" & m_Prefix & "_Currency_ID"))
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' A result of 0 leaves the current bank account unchanged; otherwise it is written through
        ''' Value rather than ManagedValue.
        ''' </summary>
        Private Sub SetDefaultBankAccount(hasCompany As Boolean)
            Dim bankAccountID As Long = GetDefaultBankAccount(hasCompany)
            If bankAccountID <> 0 Then
                Properties(Prefix & "Document_BankAccount_ID").Value = bankAccountID
            End If
        End Sub

        ''' <summary>
        ''' Returns 0 when there is no company row. Sources are queried in priority order: account
        ''' (only if one is set), then company site, then company. The first source that returns a
        ''' row decides alone.
        ''' </summary>
        Private Function GetDefaultBankAccount(hasCompany As Boolean) As Long
            If Not hasCompany Then
                Return 0
            End If
            Dim sqls As New List(Of String)
            Dim currentAccountId As Long = AccountId
            Dim baseSql As String = "SELECT BankAccount_ID, BankAccount_Active FROM terpBankAccounts"
            If currentAccountId <> 0 Then
                sqls.Add(baseSql & " INNER JOIN terpAccounts ON Account_" & m_Prefix & "_BankAccount_ID = BankAccount_ID WHERE Account_ID = " & currentAccountId)
            End If
            sqls.Add(baseSql & " INNER JOIN terpCompaniesSites ON CompanySite_" & m_Prefix & "_BankAccount_ID = BankAccount_ID  WHERE CompanySite_ID = " & CLng(Properties(m_Prefix & "Document_CompanySite_ID").Value))
            sqls.Add(baseSql & " INNER JOIN terpCompanies ON Company_" & m_Prefix & "_BankAccount_ID = BankAccount_ID  WHERE Company_ID = " & CLng(Properties(m_Prefix & "Document_Company_ID").Value))
            For Each tbl As Table In Portal.GetTables(sqls.ToArray())
                If tbl.RowCount > 0 Then
                    Dim bankAccountID As Long = tbl.GetValueAsInt64(0, "BankAccount_ID")
                    ' The bank is used only if active and not restricted by
                    ' AllowCreatingFromAccountStatementOnly for this business object type;
                    ' otherwise 0 is returned without trying later sources. Example: an inactive
                    ' account bank gives 0 even when the company has an active one.
                    If tbl.GetValueAsBoolean(0, "BankAccount_Active") AndAlso Not BankAccountRestrictions.AllowCreatingFromAccountStatementOnly(Portal, UniqueId.Boid, bankAccountID) Then
                        Return bankAccountID
                    End If
                    Return 0
                End If
            Next
            Return 0
        End Function

#Region "Discount"
        ''' <summary>
        ''' calculate amount when property changed
        ''' </summary>
        Protected Overridable Sub UpdateDiscount(ByRef sender As BusinessProperty, ByVal OldValue As Object)
            ' All line saves and the header update go into one DBScript with a transaction,
            ' committed together when Execute runs.
            Dim dbs As DBScript = Portal.CreateDBScript
            Try
                Dim documentDiscount As Decimal = CDec(sender.Value)
                dbs.AddBeginTransaction()
                dbs.AddCommitAllTransactionsOnExecute()

                'Alle relevanten Positionen abrufen
                Dim tbl As Table = GetTable($"SELECT {Prefix}DocumentItem_ID, {Prefix}DocumentItem_BOID FROM terp{Prefix}DocumentsItems WHERE {Prefix}DocumentItem_BOID IN ([{{GetBusinessObjectMemberIDs(3fe286ee-c75f-48dc-9c73-1775b0205911)}}]) AND {Prefix}DocumentItem_{Prefix}Document_ID={ID}")

                ' The arrays are sized RowCount - 1, so zero rows give empty arrays, the loop is
                ' skipped and no lines are opened or changed.
                Dim ids(tbl.RowCount - 1) As Long
                Dim boids(tbl.RowCount - 1) As Long
                For r As Integer = 0 To tbl.RowCount - 1
                    ids(r) = CLng(tbl.GetValue(r, 0))
                    boids(r) = CLng(tbl.GetValue(r, 1))
                Next
                ' Each opened line gets the header discount as a managed value and recomputes its
                ' amount through ProductBase.UpdateAmount; a line that is not a ProductBase makes
                ' the cast throw.
                Dim itms() As BusinessItem = Portal.OpenItems(Me, ids, boids, BusinessItem.OpenStyle.OpenForWrite, Me)
                Try
                    For i As Integer = 0 To itms.GetUpperBound(0)
                        itms(i).Properties(Prefix & "DocumentItem_Discount").ManagedValue = documentDiscount
                        CType(itms(i), OblaTec.BusinessSuite.SalesPurchaseBase.Documents.Items.ProductBase).UpdateAmount()
                    Next
                    ' On any failure the opened items are closed without saving and the exception
                    ' is rethrown to the outer handler, which restores the old discount.
                    Portal.SaveAndCloseItems(itms, dbs, Me)
                Catch ex As Exception
                    Portal.Trace.Log(ex, Me)
                    Portal.CloseItems(itms, Me)
                    Throw
                End Try
                ' The header discount update is queued after the line saves and sent with them in
                ' the single Execute call below.
                dbs.AddSQL($"UPDATE terp{m_Prefix}Documents SET {m_Prefix}Document_Discount={sender.GetValueSQL(True, DateFormat.GeneralDate)} WHERE {m_Prefix}Document_ID={ID}")
                dbs.Execute()
                ' Setting OriginalValue after a successful Execute marks the discount as saved. On
                ' failure the outer handler puts OldValue back and rethrows, and Finally always
                ' disposes the script.
                sender.OriginalValue = sender.Value
            Catch
                sender.ManagedValue = OldValue
                Throw
            Finally
                dbs.Dispose()
            End Try
        End Sub
#End Region


        ''' <summary>
        ''' Setting of the necessary fields of the document
        ''' </summary>
        Public Overridable Sub SetDateDue()
            ' Parameterless overload that calls the main overload with forceRefresh False.
            SetDateDue(False)
        End Sub

        ''' <summary>
        ''' A document date of MinValue sets the due date to MinValue and returns without touching
        ''' its read-only flag. No payment condition gives a due date equal to the document date and
        ''' a read-only field. Otherwise the due date is the document date plus DaysNet, for example
        ''' 30 days later for DaysNet 30. Convert.ToInt32 rounds DaysNet half to even, so 14.5
        ''' becomes 14. Exceptions end the method silently, leaving whatever was set.
        ''' </summary>
        Public Overridable Sub SetDateDue(forceRefresh As Boolean)
            Try
                Dim documentDate As DateTime = CDate(Properties($"{Prefix}Document_Date").Value)
                If documentDate = DateTime.MinValue Then
                    Properties($"{Prefix}Document_DateDue").ManagedValue = DateTime.MinValue
                    Return
                End If
                Dim paymentConditionEditable As Boolean = False
                Dim paymentConditionID As Long = CLng(Properties($"{Prefix}Document_PaymentCondition_ID").Value)
                If paymentConditionID = 0 Then
                    Properties($"{Prefix}Document_DateDue").ManagedValue = Properties($"{Prefix}Document_Date").Value
                Else
                    paymentConditionEditable = Portal.Cache.GetItemBoolean(paymentConditionID, "[{PaymentCondition_DateDueEditable}]")
                    Dim daysNet As Integer = Convert.ToInt32(Portal.Cache.GetItemDecimal(paymentConditionID, "[{PaymentCondition_DaysNet}]"))
                    Properties($"{Prefix}Document_DateDue").ManagedValue = documentDate.AddDays(daysNet)
                End If
                Properties($"{Prefix}Document_DateDue").ReadOnly = Not paymentConditionEditable
            Catch ex As Exception
                Return
            End Try
        End Sub

        ''' <summary>
        ''' Set the readonly flag of the "Date Due" field depending from the Payment Conditions parameter.
        ''' </summary>
        Public Overridable Sub SetDateDueReadOnlyByPaymentConditions()
            ' The variable holds the PaymentCondition_DateDueEditable flag, so the field is
            ' read-only unless the payment condition allows editing, and always read-only when no
            ' payment condition is set.
            Dim isDateDueReadOnly As Boolean = False

            Dim paymentConditionID As Long = CLng(Properties($"{Prefix}Document_PaymentCondition_ID").Value)
            If paymentConditionID <> 0 Then
                isDateDueReadOnly = Portal.Cache.GetItemBoolean(paymentConditionID, "[{PaymentCondition_DateDueEditable}]")
            End If

            Properties($"{Prefix}Document_DateDue").ReadOnly = Not isDateDueReadOnly
        End Sub

        ''' <summary>
        ''' Only a new document with a managed number gets one; an empty Runtime_AutoNumberFilter
        ''' assigns nothing.
        ''' </summary>
        Public Overridable Sub SetAutoNumber()
            If ID <> 0 Then Return

            With Properties($"{Prefix}Document_Number")
                If .ContentType <> PropertyInfo.ContentType.ctManagedValue Then Return

                ' Numberkreis immer für "EingebucheDocumente"
                Dim companyID As Long = CLng(Properties($"{Prefix}Document_Company_ID").Value)
                Dim runtimeFilter As String = CStr(Properties("Runtime_AutoNumberFilter").Value)
                If runtimeFilter = "" Then Return 'S75378 Don't assign a New Number
                ' The number is resolved from Number_Next in tbw2Numbers for the row matching the
                ' filter and the company ID. Quotes in the filter are doubled for the SQL literal,
                ' so ab'c is written as 'ab''c'.
                .ManagedValue = New ResolveAutoNumber("tbw2Numbers", "Number_Next",
                               $"Number_Filter='{runtimeFilter.Replace("'", "''")}' AND Number_Item_ID={companyID}")
                .AllowManagedUpdate = True
            End With
        End Sub


        ''' <summary>
        ''' Empty hook with no base behaviour; derived classes override it.
        ''' </summary>
        Protected Overridable Sub SetAutoNumberFilter()

        End Sub

    End Class
End Namespace
