' Manages an expense entry that can carry an expenditure (purchase) part, a billable (sales) part,
' or both, switched by the Expense_Expenditure and Expense_Billable flags. Means-of-payment data
' loaded from the database fixes the company, payment currency, reimbursability and
' company-currency rate. Property changes run through OnPropertyChanged into one recalculation
' chain: currency rates, then the purchase cost price, then the cost amount with its tax, then
' conversions into company, base and reimbursement currency. Status actions move the expense
' between in progress, submitted and rejected, and record approval. Save and delete checks refuse
' restricted edits or deletion once the expense has left the in-progress status.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls.TreeGrid
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Global
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.Products
Imports Nortavex.BW2Client.Extensions

Namespace Services
    ''' <summary>
    ''' Acts as an accounting source document for attachments. Summary, DocumentDate and
    ''' CanDeleteSourceDocument answer for that role, and UniqueId and BusinessItem identify this
    ''' item as the attachment parent.
    ''' </summary>
    Public Class Expense

        Inherits ServiceBase
        Implements Documents.IAttachmentAccountingSourceDocument

        ''' <summary>
        ''' The action key and the caption key share one string. OnCreate registers the menu entry
        ''' under it, OnControlEvent looks the entry up by it, and OnMenuItemClick dispatches on it.
        ''' </summary>
        Private Const AssignDocumentLinkRoleActionKey As String = "AssignDocumentLinkRole"
        Private Const AssignDocumentLinkRoleCaptionKey As String = "AssignDocumentLinkRole"

        ''' <summary>
        ''' Read-only snapshot of a means of payment and its company. Fields are set only inside
        ''' Load, so exchange rates stay as they were on the date given to Load. The owner rebuilds
        ''' the snapshot in OnCreate and whenever Expense_MeansOfPayment_ID changes.
        ''' </summary>
        Private Class MeansOfPaymentInformation
            Private m_CompanyId As Int64
            Private m_CurrencyId As Int64
            Private m_CurrencyRate As Decimal
            Private m_CompanyCurrencyId As Int64
            Private m_CompanyCurrencyRate As Decimal
            Private m_Reimbursable As Boolean
            Private m_ExpenseProductId As Int64
            Private m_FinancialAccountId As Int64

            Public ReadOnly Property CompanyId() As Int64
                Get
                    Return m_CompanyId
                End Get
            End Property

            Public ReadOnly Property CurrencyId() As Int64
                Get
                    Return m_CurrencyId
                End Get
            End Property

            Public ReadOnly Property CurrencyRate() As Decimal
                Get
                    Return m_CurrencyRate
                End Get
            End Property

            Public ReadOnly Property CompanyCurrencyId() As Int64
                Get
                    Return m_CompanyCurrencyId
                End Get
            End Property

            Public ReadOnly Property CompanyCurrencyRate() As Decimal
                Get
                    Return m_CompanyCurrencyRate
                End Get
            End Property

            Public ReadOnly Property Reimbursable() As Boolean
                Get
                    Return m_Reimbursable
                End Get
            End Property

            Public ReadOnly Property ExpenseProductId() As Int64
                Get
                    Return m_ExpenseProductId
                End Get
            End Property

            Public ReadOnly Property FinancialAccountId() As Int64
                Get
                    Return m_FinancialAccountId
                End Get
            End Property

            ''' <summary>
            ''' Returns Nothing when there is no item or when the means-of-payment property holds a
            ''' ResolveID instead of a number. Otherwise the numeric id is passed to the id
            ''' overload.
            ''' </summary>
            Public Shared Function Load(item As BusinessItem, expenseDate As Date) As MeansOfPaymentInformation
                Dim anInfo As MeansOfPaymentInformation = Nothing
                If item IsNot Nothing AndAlso Not TypeOf (item.Properties("Expense_MeansOfPayment_ID").Value) Is ResolveID Then
                    anInfo = Load(CLng(item.Properties("Expense_MeansOfPayment_ID").Value), expenseDate)
                End If
                Return anInfo
            End Function

            ''' <summary>
            ''' An id of 0 or a query that returns no rows gives Nothing, so every caller must treat
            ''' Nothing as "no means of payment". The query left-joins the company so that the
            ''' company's purchase currency is read along with the payment row.
            ''' </summary>
            Public Shared Function Load(meansOfPaymentId As Int64, expenseDate As Date) As MeansOfPaymentInformation
                Dim anInfo As MeansOfPaymentInformation

                If meansOfPaymentId = 0 Then
                    anInfo = Nothing
                Else
                    Dim aSQLString As String = "SELECT MeansOfPayment_Product_ID, " &
                        "MeansOfPayment_Currency_ID, " &
                        "MeansOfPayment_Reimbursable, " &
                        "MeansOfPayment_FinancialAccount_ID, " &
                        "Company_ID, " &
                        "Company_Purchase_Currency_ID " &
                    "FROM terpMeansOfPayments " &
                    "LEFT JOIN terpCompanies ON Company_ID = MeansOfPayment_Company_ID " &
                    "WHERE MeansOfPayment_ID = " & meansOfPaymentId

                    Dim aMoPInfoTable As Tools.Table = Portal.CurrentInstance.GetTable(aSQLString)


                    Dim aNewMoPInfo As MeansOfPaymentInformation = Nothing
                    If aMoPInfoTable IsNot Nothing AndAlso aMoPInfoTable.RowCount > 0 Then
                        aNewMoPInfo = New MeansOfPaymentInformation()
                        aNewMoPInfo.m_CompanyId = CLng(aMoPInfoTable.GetValue("Company_ID"))
                        Dim aCC As Business.ICurrencyCalculator = Business.CurrencyCalculatorFactory.Instance

                        aNewMoPInfo.m_CurrencyId = CLng(aMoPInfoTable.GetValue("MeansOfPayment_Currency_ID"))
                        ' The payment currency rate is taken for the owning company on the expense
                        ' date. The company purchase currency below uses the same company and
                        ' date.
                        aNewMoPInfo.m_CurrencyRate = aCC.GetExchangeRate(aNewMoPInfo.m_CurrencyId, aNewMoPInfo.m_CompanyId, expenseDate)

                        aNewMoPInfo.m_CompanyCurrencyId = CLng(aMoPInfoTable.GetValue("Company_Purchase_Currency_ID"))
                        aNewMoPInfo.m_CompanyCurrencyRate = aCC.GetExchangeRate(aNewMoPInfo.m_CompanyCurrencyId, aNewMoPInfo.m_CompanyId, expenseDate)

                        aNewMoPInfo.m_ExpenseProductId = CLng(aMoPInfoTable.GetValue("MeansOfPayment_Product_ID"))
                        aNewMoPInfo.m_Reimbursable = CBool(aMoPInfoTable.GetValue("MeansOfPayment_Reimbursable"))
                        aNewMoPInfo.m_FinancialAccountId = CLng(aMoPInfoTable.GetValue("MeansOfPayment_FinancialAccount_ID"))
                    End If
                    anInfo = aNewMoPInfo
                End If
                Return anInfo
            End Function
        End Class

        ''' <summary>
        ''' Nothing when no means of payment is selected. CompanyID, IsExpenseReimbursable and
        ''' UpdateCompanyCurrencyInfo all fall back to their defaults in that case.
        ''' </summary>
        Private m_MeansOfPaymentInfo As MeansOfPaymentInformation
        ''' <summary>
        ''' Holds the last result of the purchase price calculator. Only RefreshCostPrizeAndAmount
        ''' writes it, and that method passes it straight to SetServiceCostPrice.
        ''' </summary>
        Private m_CostPriceInfo As PriceCalculator.PriceAndDiscount
        ''' <summary>
        ''' General properties that both HasChangedRestrictedByOwnerStatus and
        ''' HasChangedRestrictedByExpenseStatus test for changes.
        ''' </summary>
        Private Shared ReadOnly RestrictedByOwnerStatusProperties() As String = {
            "Service_DateStart",
            "Service_DateEnd",
            "Service_Personnel_ID",
            "Service_Account_ID",
            "Service_Account_ID"
        }
        ''' <summary>
        ''' Sales-side properties. Only the owner-status check (HasChangedRestrictedByOwnerStatus)
        ''' looks at this list.
        ''' </summary>
        Private Shared ReadOnly RestrictedByOwnerStatusSalesProperties() As String = {
            "Service_Project_ID",
            "Service_ProjectTask_ID",
            "Service_Product_ID",
            "Service_Item_ID",
            "Service_ServiceOrder_Case_ID",
            "Service_Billable",
            "Service_Accounted_Quantity",
            "Service_Clearable_Quantity",
            "Expense_Billable"
        }
        ''' <summary>
        ''' Purchase-side properties. Only HasChangedRestrictedByExpenseStatus looks at this list,
        ''' and OnBeforeSave uses it to refuse edits once the expense is past in progress.
        ''' </summary>
        Private Shared ReadOnly RestrictedByOwnerStatusPurchaseProperties() As String = {
            "Service_Quantity",
            "Expense_ExpenseItem_Product_ID",
            "Expense_Currency_ID",
            "Expense_ExpenseItem_Taxcode_ID",
            "Expense_Input_CurrencyRate",
            "Expense_CurrencyRate",
            "Expense_Reimbursement_CurrencyRate",
            "Expense_MeansOfPayment_ID",
            "Expense_CostAmountDisplay",
            "Expense_Expenditure"
        }
        ''' <summary>
        ''' The expense part takes priority. With both flags set and a means of payment loaded for
        ''' company 5, the result is 5 whatever the base class would report. With an expense part
        ''' but no means of payment the result is 0. With only a billable part the base company is
        ''' used. With neither part the result is 0.
        ''' </summary>
        Public Overrides ReadOnly Property CompanyID As Long
            Get

                If HasExpensePart Then
                    If m_MeansOfPaymentInfo IsNot Nothing Then
                        Return m_MeansOfPaymentInfo.CompanyId
                    Else
                        Return 0
                    End If
                ElseIf HasBillablePart Then
                    Return MyBase.CompanyID
                End If

                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Only the billable part is bound by the base class rule. A pure expenditure entry can
        ''' always change its service status.
        ''' </summary>
        Public Overrides ReadOnly Property CanChangeServiceStatus As Boolean
            Get
                If HasBillablePart Then
                    Return MyBase.CanChangeServiceStatus
                End If
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Returns False while no means of payment is loaded. SetRequiresValue and
        ''' UpdateReimbursementData rely on this.
        ''' </summary>
        Public ReadOnly Property IsExpenseReimbursable As Boolean
            Get
                Return m_MeansOfPaymentInfo IsNot Nothing AndAlso m_MeansOfPaymentInfo.Reimbursable
            End Get
        End Property

        Private ReadOnly Property HasBillablePart As Boolean
            Get
                ' The flag controls the sales side: read-only rules, required fields, container
                ' visibility and the CompanyID fallback.
                Return CBool(Properties("Expense_Billable").Value)
            End Get
        End Property

        Private ReadOnly Property HasExpensePart As Boolean
            Get
                ' The flag controls the purchase side and the expense status workflow. Each
                ' SetStatus action refuses to run without it.
                Return CBool(Properties("Expense_Expenditure").Value)
            End Get
        End Property

        ''' <summary>
        ''' Uses the personnel's short text and falls back to the cached User_Code when that text is
        ''' empty. If an expense name exists it is appended after an underscore, for example short
        ''' text ABC and name Taxi give "ABC_Taxi".
        ''' </summary>
        Public ReadOnly Property Summary As String Implements Documents.IAttachmentAccountingSourceDocument.Summary
            Get
                Dim aPersonnelId As Int64 = Properties("Service_Personnel_ID").ValueAsInt64
                Dim aSummary As String = Portal.Cache.GetItemTextShort(aPersonnelId)
                If String.IsNullOrEmpty(aSummary) Then
                    aSummary = Portal.Cache.GetCachedValue(aPersonnelId, "User_Code")
                End If
                If Not String.IsNullOrEmpty(Properties("Expense_Name").ValueAsString) Then
                    aSummary = aSummary & "_" & Properties("Expense_Name").ValueAsString
                End If
                Return aSummary
            End Get
        End Property

        Public ReadOnly Property DocumentDate As Date Implements Documents.IAttachmentAccountingSourceDocument.DocumentDate
            Get
                Return Properties("Service_DateStart").ValueAsDateTime
            End Get
        End Property

        ''' <summary>
        ''' Combines the item id, the business object id and the item GUID into the attachment
        ''' identity.
        ''' </summary>
        Public ReadOnly Property UniqueId As Nortavex.ObjectModel.ItemUniqueId Implements IAttachmentParent.UniqueId
            Get
                Return New Nortavex.ObjectModel.ItemUniqueId(ID, BusinessObject.ID, GUID)
            End Get
        End Property

        Public ReadOnly Property BusinessItem As BusinessItem Implements IAttachmentParent.BusinessItem
            Get
                Return Me
            End Get
        End Property


        ''' <summary>
        ''' The means of payment is loaded before SetRequiresValue runs, because the
        ''' reimbursement-currency requirement depends on IsExpenseReimbursable.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            m_MeansOfPaymentInfo = MeansOfPaymentInformation.Load(Me, CDate(Properties("Service_DateStart").Value))
            ' Defaults apply only to unsaved items. An unsynchronized cost lets the cost price be
            ' calculated. The status starts as in progress and the user cannot edit it, though
            ' managed updates may still change it. Rates of 1 leave amounts unconverted until real
            ' rates are looked up.
            If ID = 0 Then
                Properties("Service_CostSynchronized").ManagedValue = False
                Properties("Expense_Status_Dimension_ID").ManagedValue = Constants.CustomerServices.Dimensions.ExpenseStatusInProgress.Id
                Properties("Expense_Status_Dimension_ID").AllowManagedUpdate = True
                Properties("Expense_Status_Dimension_ID").ReadOnly = True
                Properties("Expense_Input_CurrencyRate").ManagedValue = 1
                Properties("Expense_CurrencyRate").ManagedValue = 1
                Properties("Expense_Reimbursement_CurrencyRate").ManagedValue = 1
            End If

            SetRequiresValue()

            ' Registers the document-link-role action. OnControlEvent adds it to the TGDocuments
            ' popup menu only when a row is under the cursor.
            Menus.Add(AssignDocumentLinkRoleActionKey, AssignDocumentLinkRoleCaptionKey, "actioninfo", "")
        End Sub

        ''' <summary>
        ''' Visibility is set only after layout because both update methods need Host containers,
        ''' and they do nothing while Host is Nothing.
        ''' </summary>
        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()
            UpdateSalesContainerVisibility()
            UpdatePurchaseContainerVisibility()
        End Sub

        ''' <summary>
        ''' Service_Clearable_Quantity is made writable before the base call, and the cost price and
        ''' reimbursement currency are locked after it, so those rules win over whatever the base
        ''' class sets.
        ''' </summary>
        Protected Overrides Sub SetReadOnly()

            Properties("Service_Clearable_Quantity").ReadOnly = False
            MyBase.SetReadOnly()
            Properties("Service_CostPrize").ReadOnly = True
            Properties("Expense_Reimbursement_Currency_ID").ReadOnly = True

            Dim aServiceStatus As Int64 = Properties("Service_Status_Dimension_ID").ValueAsInt64
            Dim anExpenseStatus As Int64 = Properties("Expense_Status_Dimension_ID").ValueAsInt64

            ' A saved, editable item stays editable only while its expense status is in progress
            ' or rejected, or its service status is still 0. For example, status Submitted with
            ' service status 5 makes the whole item read-only, while Rejected keeps it editable.
            If Not [ReadOnly] AndAlso ID <> 0 Then
                If anExpenseStatus = Constants.CustomerServices.Dimensions.ExpenseStatusInProgress.Id OrElse
                        anExpenseStatus = Constants.CustomerServices.Dimensions.ExpenseStatusRejected.Id OrElse
                        aServiceStatus = 0 Then
                    [ReadOnly] = False
                Else
                    [ReadOnly] = True
                End If
            End If

            ' Sales fields open only for a billable entry whose service status is still 0.
            ' Clearable quantity additionally follows NoClearableQuantity.
            If HasBillablePart AndAlso aServiceStatus = 0 Then
                Properties("Service_Product_ID").ReadOnly = False
                Properties("Service_Accounted_Quantity").ReadOnly = False
                Properties("Service_Clearable_Quantity").ReadOnly = NoClearableQuantity
                Properties("Service_Clearable_Amount").ReadOnly = False
            Else
                Properties("Service_Product_ID").ReadOnly = True
                Properties("Service_Accounted_Quantity").ReadOnly = True
                Properties("Service_Clearable_Quantity").ReadOnly = True
                Properties("Service_Clearable_Amount").ReadOnly = True
            End If

            ' Billing can only be toggled when a project is set and the service status is still 0.
            Properties("Expense_Billable").ReadOnly = CLng(Properties("Service_Project_ID").Value) = 0 OrElse CLng(Properties("Service_Status_Dimension_ID").Value) <> 0

            ' Expenditure can only be unticked while a billable part exists. SetBillableMode
            ' re-ticks Expenditure when billing is removed, so together these rules keep at least
            ' one part switched on.
            Properties("Expense_Expenditure").ReadOnly = Not HasBillablePart
            ' Without an expense part, a processed or submitted status locks the purchase inputs.
            ' Otherwise they stay open, except that the means of payment needs a personnel first.
            If Not HasExpensePart AndAlso (anExpenseStatus = Constants.CustomerServices.Dimensions.ExpenseStatusProcessed.Id OrElse anExpenseStatus = Constants.CustomerServices.Dimensions.ExpenseStatusSubmitted.Id) Then
                Properties("Expense_MeansOfPayment_ID").ReadOnly = True
                Properties("Expense_ExpenseItem_Product_ID").ReadOnly = True
                Properties("Service_Quantity").ReadOnly = True
                Properties("Expense_CostAmountDisplay").ReadOnly = True
            Else
                Properties("Expense_MeansOfPayment_ID").ReadOnly = CLng(Properties("Service_Personnel_ID").Value) = 0
                Properties("Expense_ExpenseItem_Product_ID").ReadOnly = False
                Properties("Service_Quantity").ReadOnly = False
                Properties("Expense_CostAmountDisplay").ReadOnly = False
            End If
        End Sub

        ''' <summary>
        ''' Dispatches each property change into the recalculation chain. Many branches only refresh
        ''' the fields that depend on the changed one.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)

            Select Case sender.Name
                Case "Service_DateStart"
                    'Handle start date change
                    UpdateExpenseInputCurrencyRate()
                    ' Order matters: the input and expense rates must be current before
                    ' RefreshCostPrizeAndAmount, because it passes both rates to the price
                    ' calculator. The means-of-payment snapshot is not reloaded here, so its
                    ' company currency rate keeps the date it was loaded with.
                    UpdateExpenseCurrencyRate()
                    UpdateReimbursementCurrencyRate()
                    RefreshCostPrizeAndAmount()

                Case "Service_Project_ID"
                    ' Without a project the entry cannot stay billable, so the flag is cleared
                    ' before the read-only rules are rebuilt.
                    If CLng(sender.Value) = 0 Then Properties("Expense_Billable").ManagedValue = 0
                    SetReadOnly()

                Case "Expense_Billable"
                    SetBillableMode()

                Case "Expense_Expenditure"
                    SetExpenditureMode()

                Case "Service_Personnel_ID"
                    ' A personnel change clears the selected means of payment. The reimbursement
                    ' account is then redetermined for the new employee, and the read-only state
                    ' is rebuilt because the means-of-payment field depends on a personnel being
                    ' set.
                    Properties("Expense_MeansOfPayment_ID").ManagedValue = 0
                    UpdateReimbursementData()
                    SetReadOnly()

                Case "Expense_MeansOfPayment_ID"
                    ' Selecting a means of payment resets the sales product and all quantities,
                    ' then reloads the snapshot. UpdateCompanyCurrencyInfo and
                    ' UpdateReimbursementData both read the new snapshot, so they must run after
                    ' the reload.
                    Properties("Service_Product_ID").ManagedValue = 0
                    Properties("Service_Quantity").ManagedValue = 0
                    Properties("Service_Accounted_Quantity").ManagedValue = 0
                    Properties("Service_Clearable_Quantity").ManagedValue = 0
                    m_MeansOfPaymentInfo = MeansOfPaymentInformation.Load(Me, CDate(Properties("Service_DateStart").Value))
                    UpdateCompanyCurrencyInfo()

                    If m_MeansOfPaymentInfo IsNot Nothing Then
                        ' A product the user already chose is kept. Only an empty expense product
                        ' takes the means of payment's default product.
                        If CLng(Properties("Expense_ExpenseItem_Product_ID").Value) = 0 Then
                            Properties("Expense_ExpenseItem_Product_ID").ManagedValue = m_MeansOfPaymentInfo.ExpenseProductId
                        End If
                        Properties("Expense_Currency_ID").ManagedValue = m_MeansOfPaymentInfo.CurrencyId
                        Properties("Expense_MeansOfPayment_FinancialAccount_ID").ManagedValue = m_MeansOfPaymentInfo.FinancialAccountId
                    Else
                        Properties("Expense_ExpenseItem_Product_ID").ManagedValue = 0
                        Properties("Expense_Currency_ID").ManagedValue = 0
                        Properties("Expense_MeansOfPayment_FinancialAccount_ID").ManagedValue = 0
                    End If
                    UpdateReimbursementData()
                    SetReadOnly()
                    SetRequiresValue()

                Case "Expense_CostAmountDisplay"
                    ' A user-entered total marks the cost as synchronized, so UpdateCostAmount
                    ' takes this amount instead of price times quantity, and the quantity is
                    ' forced to 1. Change notifications are suppressed during these writes and
                    ' restored in Finally even if an update throws.
                    Dim suppressPropertyChangedOld As Boolean = SuppressPropertyChanged
                    Try
                        SuppressPropertyChanged = True
                        Properties("Service_CostSynchronized").Value = True
                        Properties("Service_Quantity").ManagedValue = 1
                        UpdateCostAmount()
                    Finally
                        SuppressPropertyChanged = suppressPropertyChangedOld
                    End Try

                Case "Expense_ExpenseItem_Product_ID"
                    RefreshCostPrizeAndAmount()
                    ' The amount is recalculated only when a quantity exists. Afterwards the sales
                    ' product may be filled from the expense product, and the product's tax code,
                    ' financial account and price dimension are reloaded.
                    If Properties("Service_Quantity").ValueAsDecimal <> 0 Then UpdateCostAmount()
                    SetServiceProductByExpenseProduct()
                    UpdateProductInfo()

                Case "Expense_Currency_ID"
                    ' A new expense currency changes all three rates and the cost price, so every
                    ' converted amount (company, base and reimbursement currency) is refreshed.
                    UpdateExpenseInputCurrencyRate()
                    UpdateExpenseCurrencyRate()
                    UpdateReimbursementCurrencyRate()
                    RefreshCostPrizeAndAmount()
                    UpdateCostCC()
                    UpdateCostBC()
                    UpdateCostRC()

                Case "Expense_Reimbursement_FinancialAccount_ID"
                    ' A new reimbursement account can change the reimbursement currency. That
                    ' change then triggers the reimbursement-currency branch below.
                    UpdateReimbursementCurrencyId()

                Case "Expense_Reimbursement_Currency_ID"
                    UpdateReimbursementCurrencyRate()

                Case "Expense_Reimbursement_CurrencyRate"
                    UpdateCostRC()

                Case "Expense_CurrencyRate"
                    RefreshCostPrizeAndAmount()
                    UpdateCostCC()
                    UpdateCostBC()
                    UpdateCostRC()

                Case "Expense_ExpenseItem_Taxcode_ID"
                    RefreshCostPrizeAndAmount()
                    UpdateCostAmount()

                Case "Expense_Input_CurrencyRate"
                    RefreshCostPrizeAndAmount()
                    UpdateCostCC()

                Case "Expense_CostAmountTax"
                    ' An edited tax amount is converted into both company and base currency using
                    ' Expense_CurrencyRate.
                    Dim anExpenseRate As Decimal = CDec(Properties("Expense_CurrencyRate").Value)
                    Dim aCurrencyId As Int64 = CLng(Properties("Expense_Currency_ID").Value)
                    UpdateCostTaxCCByRate(aCurrencyId, anExpenseRate)
                    UpdateCostTaxBCByRate(aCurrencyId, anExpenseRate)

            End Select
        End Sub

        ''' <summary>
        ''' Runs after the base save so that the report totals are refreshed in the same database
        ''' script. When the expense leaves a report (new value 0), the previous report is refreshed
        ''' instead: moving from report 12 to none refreshes 12, while moving from 12 to 15
        ''' refreshes only 15.
        ''' </summary>
        Protected Overrides Sub OnSaveInternal(dbs As Database.DBScript, propertyResolver As Hashtable)
            MyBase.OnSaveInternal(dbs, propertyResolver)
            If ID <> 0 AndAlso Properties("Expense_ExpenseReport_ID").HasChanged Then
                Dim expenseReportId As Int64 = Properties("Expense_ExpenseReport_ID").ValueAsInt64
                If expenseReportId = 0 Then
                    expenseReportId = CLng(Properties("Expense_ExpenseReport_ID").OriginalValue)
                End If
                If expenseReportId <> 0 Then
                    ExpenseReport.RefreshExpenseReportAmounts(dbs, expenseReportId.ToString())
                End If
            End If
        End Sub

        ''' <summary>
        ''' Checks run in a fixed order and each one throws rather than setting cancel. Empty parts
        ''' fail first, then a missing means of payment, then the base checks, then the employee's
        ''' account, then restricted edits past in progress, and finally the tax code type.
        ''' </summary>
        Protected Overrides Sub OnBeforeSave(ByRef cancel As Boolean)

            If Not cancel AndAlso Not HasExpensePart AndAlso Not HasBillablePart Then
                Throw New BW2CancelledException("ExpenseEmpty", Nothing)
            End If

            If Not cancel AndAlso HasExpensePart AndAlso Properties("Expense_MeansOfPayment_ID").IsEmpty Then
                ' The localized "DataMissing" text contains a [{Caption}] marker, which is
                ' replaced with the caption of the means-of-payment field.
                Throw New BW2CancelledException(GetCaptionByKey("DataMissing").Replace("[{Caption}]", GetCaptionByKey("Expense_MeansOfPayment_ID")), Nothing)
            End If

            If Not cancel Then
                MyBase.OnBeforeSave(cancel)
            End If

            ' An expense part needs the employee to have an account (Personnel_Account_ID). The
            ' same account supplies the reimbursement financial account in
            ' UpdateReimbursementData.
            If Not cancel AndAlso HasExpensePart Then
                Dim aPersonnelId As Int64 = Properties("Service_Personnel_ID").ValueAsInt64
                Dim aSQLString As String = String.Format("Select Personnel_Account_ID from terpPersonnels where Personnel_ID = {0}", aPersonnelId)
                If CLng(Portal.GetSQLValue(aSQLString)) = 0 Then
                    Throw New LocalizableException("ValidationEmployeeInvoiceAddressesInExpenses", "Error while saving data. Please check the assigned invoice address in the employee")
                End If
            End If

            ' Status 0 (no expense part) and in progress allow any change. Any other status
            ' refuses a save that touches a general or purchase-side restricted property.
            If Not cancel AndAlso CLng(Properties("Expense_Status_Dimension_ID").Value) <> 0 AndAlso
             CLng(Properties("Expense_Status_Dimension_ID").Value) <> Constants.CustomerServices.Dimensions.ExpenseStatusInProgress.Id AndAlso
             HasChangedRestrictedByExpenseStatus() Then
                Throw New BW2CancelledException("ExpenseNotValidStatus", Nothing)
            End If

            If Not cancel AndAlso HasExpensePart Then
                Dim aTaxcodeId As Int64 = Properties("Expense_ExpenseItem_Taxcode_ID").ValueAsInt64
                ' Expense amounts are entered gross, so a non-inclusive tax code on the expense
                ' item is refused. An empty tax code passes this check.
                If aTaxcodeId <> 0 AndAlso Not Portal.Cache.GetItemBoolean(aTaxcodeId, "[{Taxcode_IsInclusive}]") Then
                    Throw New BW2CancelledException("ExpenseProductShouldHaveInclusiveTax", Nothing)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Shared delete hook. It is skipped for unchecked, hard and forced deletes. Otherwise it
        ''' reads the statuses and the linked accounting source documents in a single GetTables
        ''' call, using the first result row for the statuses.
        ''' </summary>
        Public Shared Sub OnDeleteItem(ItemID As Int64, BOI As Infos.BusinessObjectInfo, DeleteInfo As DeleteInfo)
            If Not DeleteInfo.IsDeletingUnchecked AndAlso Not DeleteInfo.HardDelete AndAlso Not DeleteInfo.IsForceDelete(ItemID) Then
                Dim aStatusSQL As String = String.Format(
                    "SELECT Service_Status_Dimension_ID, Expense_Status_Dimension_ID" & vbCrLf &
                    "FROM terpServices" & vbCrLf &
                    "JOIN terpExpenses ON Expense_ID = Service_ID" & vbCrLf &
                    "WHERE Service_ID = {0}", ItemID)
                Dim aDocumentsSQL As String = String.Format("SELECT DocumentLink_Document_ID" & vbCrLf &
                                                            "FROM terpDocumentsLinks" & vbCrLf &
                                                            "WHERE DocumentLink_Item_ID = {0}" & vbCrLf &
                                                            "AND EXISTS (SELECT 1 FROM terpAccountingSourceDocuments WHERE " &
                                                            "AccountingSourceDocument_Document_ID = DocumentLink_Document_ID)", ItemID)
                Dim aStreamBasedInfo As Infos.StreamBasedInfo = BOI
                Dim aResult As Tools.Table() = aStreamBasedInfo.Portal.GetTables(New String() {aStatusSQL, aDocumentsSQL})

                Dim aServiceStatus As Int64 = aResult(0).GetValueAsInt64(0, "Service_Status_Dimension_ID")
                Dim anExpenseStatus As Int64 = aResult(0).GetValueAsInt64(0, "Expense_Status_Dimension_ID")

                ' Deletion is allowed only while the service status is 0 and the expense status is
                ' in progress.
                If aServiceStatus <> 0 OrElse anExpenseStatus <> Constants.CustomerServices.Dimensions.ExpenseStatusInProgress.Id Then
                    Throw New BW2CancelledException("ExpenseNotValidStatus", Nothing)
                End If

                ' Each linked document that is registered as an accounting source document is
                ' deleted through its own DeleteInfo. All of them are added to the caller's
                ' before-delete script, so they are removed together with the expense.
                Dim aList As List(Of Int64) = aResult(1).GetTableRows().Select(Function(r As ITableRow) CLng(r("DocumentLink_Document_ID"))).ToList()
                For Each aDocumentId As Int64 In aList
                    Dim aDeleteInfo As DeleteInfo = Portal.CurrentInstance.CreateDeleteInfo(Nothing)
                    aDeleteInfo.DeleteItem(aDocumentId, Constants.DocumentManagement.Objects.Document.Id)
                    Portal.CurrentInstance.PerformDeleteInfo(aDeleteInfo, DeleteInfo.BeforeDeleteDBScript)
                Next
                Tools.ReflectionInfo.InvokeBaseClass()
            End If
        End Sub

        ''' <summary>
        ''' The role action is offered only on the TGDocuments tree and only for a real row. With 3
        ''' rows, indexes 0 to 2 qualify and -1 does not. It is inserted as the second menu entry.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            If sender.Name = "TGDocuments" AndAlso TypeOf (e) Is OnShowPopupMenu Then
                Dim anExpenseDocumentsTree As OblaTec.BW2Browser.Controls.TreeGrid = CType(sender, OblaTec.BW2Browser.Controls.TreeGrid)
                Dim anArgs As OnShowPopupMenu = CType(e, OnShowPopupMenu)

                If anArgs.RowIndex > -1 AndAlso anArgs.RowIndex < anExpenseDocumentsTree.InnerTable.RowCount Then
                    anArgs.MenuBar.AddAtPosition(Menus(AssignDocumentLinkRoleActionKey), 1)
                End If
            End If

        End Sub

        Protected Overrides Sub OnMenuItemClick(Key As String, button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClick(Key, button)
            Select Case Key
                Case AssignDocumentLinkRoleActionKey
                    ' The tree is fetched from Host by name, so a form without TGDocuments cannot
                    ' use this action.
                    Dim anExpenseDocumentsTree As OblaTec.BW2Browser.Controls.TreeGrid = CType(Host.Control("TGDocuments"), OblaTec.BW2Browser.Controls.TreeGrid)

                    SetDocumentLinkRole(anExpenseDocumentsTree)

            End Select
        End Sub

        ''' <summary>
        ''' The read-only and required-value rules are rebuilt first, so the ReadOnly test on
        ''' clearable quantity below reflects the new mode.
        ''' </summary>
        Private Sub SetBillableMode()
            SetReadOnly()
            SetRequiresValue()
            If HasBillablePart Then
                SetServiceProductByExpenseProduct()

                ' Empty sales quantities default to the expense quantity. For example, quantity 3
                ' with accounted quantity 0 gives an accounted quantity of 3, and clearable
                ' quantity is filled only when it is editable.
                If CDec(Properties("Service_Accounted_Quantity").Value) = 0 Then
                    Properties("Service_Accounted_Quantity").Value = CDec(Properties("Service_Quantity").Value)
                End If

                If CDec(Properties("Service_Clearable_Quantity").Value) = 0 AndAlso Not Properties("Service_Clearable_Quantity").ReadOnly Then
                    Properties("Service_Clearable_Quantity").Value = CDec(Properties("Service_Quantity").Value)
                End If
            Else
                ' Removing billing forces the expenditure part on and clears the sales product and
                ' quantities.
                Properties("Expense_Expenditure").ManagedValue = True ' Prevent to have billable item without expenditure mode.
                Properties("Service_Product_ID").ManagedValue = Nothing
                Properties("Service_Accounted_Quantity").ManagedValue = 0
                Properties("Service_Clearable_Quantity").ManagedValue = 0
            End If
            UpdateSalesContainerVisibility()
        End Sub


        ''' <summary>
        ''' Required fields follow the current mode: project and sales product for billing, and
        ''' means of payment, expense product, quantity and status for expenditure. The
        ''' reimbursement currency is required only for a reimbursable means of payment.
        ''' </summary>
        Private Sub SetRequiresValue()
            Properties("Expense_Reimbursement_Currency_ID").RequiresValue = IsExpenseReimbursable
            Properties("Service_Project_ID").RequiresValue = HasBillablePart
            Properties("Service_Product_ID").RequiresValue = HasBillablePart
            Properties("Expense_MeansOfPayment_ID").RequiresValue = HasExpensePart
            Properties("Expense_ExpenseItem_Product_ID").RequiresValue = HasExpensePart
            Properties("Service_Quantity").RequiresValue = HasExpensePart
            Properties("Expense_Status_Dimension_ID").RequiresValue = HasExpensePart
        End Sub

        ''' <summary>
        ''' The expense product is copied into the sales product only when the entry is billable,
        ''' the sales product is empty, and the variant is marked for sales
        ''' (ProductVariant_PartSales = 1). The TOP 1 1 query returns 1 exactly when such a variant
        ''' exists.
        ''' </summary>
        Private Sub SetServiceProductByExpenseProduct()
            If HasBillablePart AndAlso
              CLng(Properties("Service_Product_ID").Value) = 0 AndAlso
              CLng(Properties("Expense_ExpenseItem_Product_ID").Value) <> 0 AndAlso
              CInt(GetSQLValue("SELECT TOP 1 1 FROM terpProductsVariants WHERE ProductVariant_PartSales = 1 AND " &
                              "ProductVariant_ID = " & CLng(Properties("Expense_ExpenseItem_Product_ID").Value))) = 1 Then
                Properties("Service_Product_ID").Value = CLng(Properties("Expense_ExpenseItem_Product_ID").Value)
            End If
        End Sub

        Private Sub UpdateSalesContainerVisibility()
            If Host IsNot Nothing Then
                If HasBillablePart Then
                    Host.Container("SalesContainer").Visible = True
                Else
                    Host.Container("SalesContainer").Visible = False
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns at the first changed property in the general or sales lists. Purchase-side
        ''' fields are not part of this owner-status check.
        ''' </summary>
        Protected Overrides Function HasChangedRestrictedByOwnerStatus() As Boolean
            For Each aPropName As String In RestrictedByOwnerStatusProperties
                If Properties(aPropName).HasChanged Then
                    Return True
                End If
            Next

            For Each aPropName As String In RestrictedByOwnerStatusSalesProperties
                If Properties(aPropName).HasChanged Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' A quantity change drops the user-entered total, so the amount goes back to price times
        ''' quantity. For example, a price of 12.50 with quantity 4 gives 50.00 before the price
        ''' dimension and tax are applied. Billable entries then continue in the base handler, while
        ''' pure expenditures recompute the cost amount here.
        ''' </summary>
        Protected Overrides Sub OnServiceQuantityChanged(sender As BusinessProperty, OldValue As Object)
            Dim anOldSuppressPropertyState As Boolean = SuppressPropertyChanged
            Try
                SuppressPropertyChanged = True
                Properties("Service_CostSynchronized").Value = False
            Finally
                SuppressPropertyChanged = anOldSuppressPropertyState
            End Try


            If Not SuppressSubRequests Then
                RefreshCostPrizeAndAmount()
            End If

            If HasBillablePart Then
                MyBase.OnServiceQuantityChanged(sender, OldValue)
            Else
                UpdateCostAmount()
            End If
        End Sub

        ''' <summary>
        ''' The purchase price depends on the account, so it is refreshed before the base handling.
        ''' Because this method uses Shadows, a call made through a base-typed reference runs the
        ''' base method and skips this refresh.
        ''' </summary>
        Protected Overridable Shadows Sub OnAccountChanged(sender As BusinessProperty, OldValue As Object)
            If Not SuppressSubRequests Then
                RefreshCostPrizeAndAmount()
            End If

            MyBase.OnAccountChanged(sender, OldValue)
        End Sub

        ''' <summary>
        ''' The company currency and its rate come from the means of payment's company. Without a
        ''' means of payment, the base currency with rate 1 is used.
        ''' </summary>
        Protected Overrides Sub UpdateCompanyCurrencyInfo()
            If m_MeansOfPaymentInfo IsNot Nothing Then
                Properties("Service_CC_Currency_ID").ManagedValue = m_MeansOfPaymentInfo.CompanyCurrencyId
                Properties("Service_CC_CurrencyRate").ManagedValue = m_MeansOfPaymentInfo.CompanyCurrencyRate
            Else
                Properties("Service_CC_Currency_ID").ManagedValue = CurrencyCalculatorFactory.Instance.BaseCurrency.Id
                Properties("Service_CC_CurrencyRate").ManagedValue = 1
            End If
        End Sub

        ''' <summary>
        ''' A price per product units value of 0 marks a flat rate, and the whole price goes into
        ''' the clearable amount. Otherwise the unit price is the price divided by those units,
        ''' rounded to the currency's decimal places: a price of 100 over 3 units with 2 decimals
        ''' gives 33.33.
        ''' </summary>
        Protected Overrides Sub SetServicePrice(PriceInfo As ServicePriceCalculator.ServicePriceInfo)
            If PriceInfo.PricePerProductUnits = 0 Then
                Properties("Service_IsFlatrate").Value = True
                Properties("Service_Clearable_Amount").Value = PriceInfo.Price
            Else
                Properties("Service_IsFlatrate").Value = False
                Properties("Service_Prize").ManagedValue = Math.Round(PriceInfo.Price / PriceInfo.PricePerProductUnits, CInt(CurrencyCalculatorFactory.Instance.GetCurrency(CurrencyID).DecimalPlaces))
            End If
        End Sub

        Private Sub SetExpenditureMode()
            SetReadOnly()
            SetRequiresValue()
            ' Switching expenditure on always restarts the status at in progress. Switching it off
            ' clears the status to 0 along with the means of payment, expense product and
            ' quantity.
            If HasExpensePart Then
                Properties("Expense_Status_Dimension_ID").ManagedValue = Constants.CustomerServices.Dimensions.ExpenseStatusInProgress.Id
            Else
                Properties("Expense_Status_Dimension_ID").ManagedValue = 0
                Properties("Expense_MeansOfPayment_ID").ManagedValue = Nothing
                Properties("Expense_ExpenseItem_Product_ID").ManagedValue = Nothing
                Properties("Service_Quantity").ManagedValue = 0
            End If

            UpdatePurchaseContainerVisibility()
        End Sub


        Private Sub UpdatePurchaseContainerVisibility()
            If Host IsNot Nothing Then
                If HasExpensePart Then
                    Host.Container("PurchaseContainer").Visible = True
                Else
                    Host.Container("PurchaseContainer").Visible = False
                End If
            End If
        End Sub

        ''' <summary>
        ''' The purchase price record is looked up with ProductVariantPrize_ID equal to the expense
        ''' product id. A price dimension of 0 or less becomes 1, because UpdateCostAmount divides
        ''' the amount by it.
        ''' </summary>
        Private Sub UpdateProductInfo()
            Dim aProductId As Int64 = CLng(Properties("Expense_ExpenseItem_Product_ID").Value)

            If aProductId <> 0 Then
                Dim aProductInfoTable As Tools.Table = Portal.GetTable("SELECT " &
                    "ProductVariantPrize_Purchase_Taxcode_ID, " &
                    "ProductVariantPrize_Purchase_FinancialAccount_ID, " &
                    "ProductVariantPrize_PurchasePrizeDimension " &
                    "FROM terpProductsVariantsPrizes WHERE ProductVariantPrize_ID = " & aProductId)
                Properties("Expense_ExpenseItem_Taxcode_ID").ManagedValue = CLng(aProductInfoTable.GetValue("ProductVariantPrize_Purchase_Taxcode_ID"))
                Properties("Expense_ExpenseItem_FinancialAccount_ID").ManagedValue = CLng(aProductInfoTable.GetValue("ProductVariantPrize_Purchase_FinancialAccount_ID"))
                Dim aPrizeDimension As Integer = CInt(aProductInfoTable.GetValue("ProductVariantPrize_PurchasePrizeDimension"))
                If aPrizeDimension > 0 Then
                    Properties("Expense_ExpenseItem_PrizeDimension").ManagedValue = aPrizeDimension
                Else
                    Properties("Expense_ExpenseItem_PrizeDimension").ManagedValue = 1
                End If
            Else
                Properties("Expense_ExpenseItem_Taxcode_ID").ManagedValue = 0
                Properties("Expense_ExpenseItem_FinancialAccount_ID").ManagedValue = 0
                Properties("Expense_ExpenseItem_PrizeDimension").ManagedValue = 1
            End If
        End Sub

        ''' <summary>
        ''' The reimbursement account is 0 unless the means of payment is reimbursable and an
        ''' employee is set. The employee account's purchase financial account is preferred, with
        ''' the company's purchase account as a fallback.
        ''' </summary>
        Private Sub UpdateReimbursementData()

            Dim aReimbursementFinAccId As Int64 = CLng(Properties("Expense_Reimbursement_FinancialAccount_ID").Value)
            Dim aNewReimbursementFinAccId As Int64 = 0

            If IsExpenseReimbursable Then
                Dim aEmployeeId As Int64 = CLng(Properties("Service_Personnel_ID").Value)
                If aEmployeeId <> 0 Then
                    Dim aSQLString As String = "SELECT Account_Purchase_FinancialAccount_ID FROM terpPersonnels LEFT JOIN terpAccounts ON Account_ID = Personnel_Account_ID WHERE Personnel_ID = " & aEmployeeId
                    aNewReimbursementFinAccId = CLng(Portal.CurrentInstance.GetTable(aSQLString).GetValue("Account_Purchase_FinancialAccount_ID"))

                    If aNewReimbursementFinAccId = 0 Then
                        'if employee Purchase FinancialAccount_ID not defined get it from company
                        aNewReimbursementFinAccId = Portal.Cache.GetItemID(CompanyID, "[{Company_Purchase_FinancialAccount_ID}]")
                    End If
                End If
            End If

            ' The property is written only when the value differs. A change starts a chain of
            ' handlers in OnPropertyChanged: the reimbursement currency is updated, then its rate,
            ' then the reimbursement-currency amount.
            If aReimbursementFinAccId <> aNewReimbursementFinAccId Then
                Properties("Expense_Reimbursement_FinancialAccount_ID").Value = aNewReimbursementFinAccId
            End If
        End Sub

        ''' <summary>
        ''' The reimbursement currency is the currency of the reimbursement financial account, or 0
        ''' when no account is set.
        ''' </summary>
        Private Sub UpdateReimbursementCurrencyId()
            Dim aReimbursementFinAccId = CLng(Properties("Expense_Reimbursement_FinancialAccount_ID").Value)
            Dim aReimbursementCurId As Int64 = 0

            If aReimbursementFinAccId <> 0 Then
                aReimbursementCurId = Portal.Cache.GetItemID(aReimbursementFinAccId, "[{FinancialAccount_Currency_ID}]")
            End If

            If aReimbursementCurId <> CLng(Properties("Expense_Reimbursement_Currency_ID").Value) Then
                Properties("Expense_Reimbursement_Currency_ID").Value = aReimbursementCurId
            End If

        End Sub

        ''' <summary>
        ''' Notifications are suppressed for the whole calculation and restored in Finally, so
        ''' intermediate writes do not re-enter the change handlers. Rounding uses the decimal
        ''' places of the CurrencyID currency.
        ''' </summary>
        Protected Overrides Sub UpdateCostAmount()
            Dim anOldSuppressPropertyState As Boolean = SuppressPropertyChanged
            Try


                SuppressPropertyChanged = True
                Dim aCurrency As Int32 = CurrencyCalculatorFactory.Instance.GetCurrency(CurrencyID).DecimalPlaces
                Dim anExpenseAmount As Decimal
                ' A synchronized entry uses the user's total. Otherwise price times quantity is
                ' used: 2.40 × 10 gives 24.00.
                If CBool(Properties("Service_CostSynchronized").Value) Then 'У нас заполенно количество затраты и пришла информация от пользователя о том сколько стоила затрата
                    anExpenseAmount = CDec(Properties("Expense_CostAmountDisplay").Value)
                Else
                    anExpenseAmount = Math.Round(CDec(Properties("Service_CostPrize").Value) * CDec(Properties("Service_Quantity").Value), aCurrency)
                End If

                Dim aPrizeDimension = CDec(Properties("Expense_ExpenseItem_PrizeDimension").Value)
                ' The amount is divided by the price dimension. With dimension 100, the 24.00
                ' above becomes 0.24, and with dimension 1 it stays unchanged.
                If aPrizeDimension > 0 Then
                    anExpenseAmount = Math.Round(anExpenseAmount / aPrizeDimension, aCurrency)
                End If


                'Update fields editted by user at first

                Dim anExpenseTaxcodeId As Int64 = CLng(Properties("Expense_ExpenseItem_Taxcode_ID").Value)
                Dim aTaxCalculator As Business.Taxes.ITaxCalculator = ContainerFactory.GetItem(Of Business.Taxes.ITaxCalculator)(Nothing)
                ' For an inclusive tax code the tax is taken out of the gross total. If
                ' GetTaxGross returns 4.00 on 24.00, the cost amount is 20.00, the display amount
                ' 24.00 and the tax 4.00. For other tax codes the tax is added on top of the
                ' amount.
                If aTaxCalculator.IsInclusive(anExpenseTaxcodeId) Then
                    Dim anExpenseTaxAmount As Decimal = aTaxCalculator.GetTaxGross(anExpenseTaxcodeId, anExpenseAmount)
                    Properties("Service_CostAmount").ManagedValue = anExpenseAmount - anExpenseTaxAmount
                    Properties("Expense_CostAmountDisplay").ManagedValue = anExpenseAmount
                    Properties("Expense_CostAmountTax").ManagedValue = anExpenseTaxAmount
                Else
                    Dim anExpenseTaxAmount As Decimal = aTaxCalculator.GetTaxNet(anExpenseTaxcodeId, anExpenseAmount)
                    Properties("Service_CostAmount").ManagedValue = anExpenseAmount
                    Properties("Expense_CostAmountDisplay").ManagedValue = anExpenseAmount
                    Properties("Expense_CostAmountTax").ManagedValue = anExpenseTaxAmount
                End If
                ' The converted amounts read the values written above, so they must be refreshed
                ' last.
                UpdateCostCC()
                UpdateCostBC()
                UpdateCostRC()
            Finally
                SuppressPropertyChanged = anOldSuppressPropertyState
            End Try
        End Sub

        ''' <summary>
        ''' Converts into company currency with the input rate. The cost goes through the base
        ''' method and the tax through UpdateCostTaxCCByRate.
        ''' </summary>
        Protected Overrides Sub UpdateCostCC()
            Dim anInputRate As Decimal = CDec(Properties("Expense_Input_CurrencyRate").Value)
            Dim aCurrencyId As Int64 = CLng(Properties("Expense_Currency_ID").Value)
            UpdateCostCCByRate(aCurrencyId, anInputRate)
            UpdateCostTaxCCByRate(aCurrencyId, anInputRate)
        End Sub

        ''' <summary>
        ''' Converts into base currency with the expense rate, covering both the cost and the tax.
        ''' </summary>
        Protected Overrides Sub UpdateCostBC()
            Dim anExpenseRate As Decimal = CDec(Properties("Expense_CurrencyRate").Value)
            Dim aCurrencyId As Int64 = CLng(Properties("Expense_Currency_ID").Value)
            UpdateCostBCByRate(aCurrencyId, anExpenseRate)
            UpdateCostTaxBCByRate(aCurrencyId, anExpenseRate)
        End Sub

        Private Sub RefreshCostPrizeAndAmount()
            ' Nothing is recalculated for read-only items, when sub-requests are suppressed, or
            ' when the user entered the total, so a typed amount is never replaced by a list
            ' price.
            If [ReadOnly] OrElse SuppressSubRequests OrElse CBool(Properties("Service_CostSynchronized").Value) Then Exit Sub

            Dim aPriceCalculator As PriceCalculator.Purchase.IPurchasePriceCalculator = ContainerFactory.GetItem(Of PriceCalculator.Purchase.IPurchasePriceCalculator)(Nothing)
            Dim anInputParams As New PriceCalculator.Purchase.PurchasePriceCalculatorParameters()
            anInputParams.AccountId = CLng(Properties("Service_Account_ID").Value)
            anInputParams.ProductId = CLng(Properties("Expense_ExpenseItem_Product_ID").Value)
            ' The expense product id is passed as both product and variant id. Callers must call
            ' UpdateCostAmount themselves if the amount should follow the new price.
            anInputParams.ProductVariantId = CLng(Properties("Expense_ExpenseItem_Product_ID").Value)
            anInputParams.CurrencyId = CLng(Properties("Expense_Currency_ID").Value)
            anInputParams.Quantity = CDec(Properties("Service_Quantity").Value)
            anInputParams.TaxCodeId = CLng(Properties("Expense_ExpenseItem_Taxcode_ID").Value)
            anInputParams.InputCurrencyRate = CDec(Properties("Expense_Input_CurrencyRate").Value)
            anInputParams.CurrencyRate = CDec(Properties("Expense_CurrencyRate").Value)
            anInputParams.Date = CDate(Properties("Service_DateStart").Value)
            m_CostPriceInfo = aPriceCalculator.Calculate(anInputParams)
            SetServiceCostPrice(m_CostPriceInfo)
        End Sub


        Private Sub SetServiceCostPrice(PriceInfo As PriceCalculator.PriceAndDiscount)
            Properties("Service_CostPrize").ManagedValue = PriceInfo.Price
        End Sub


        ''' <summary>
        ''' The rate is 1 for an empty currency or for the base currency. Otherwise the exchange
        ''' rate for CompanyID is used, taken on the start date or on today when no date after
        ''' Date.MinValue is set.
        ''' </summary>
        Private Sub UpdateExpenseCurrencyRate()
            Dim anExpenseCurrencyId As Int64 = CLng(Properties("Expense_Currency_ID").Value)
            Dim aCurrencyCalculator As Business.ICurrencyCalculator = Business.CurrencyCalculatorFactory.Instance
            If anExpenseCurrencyId <> 0 AndAlso anExpenseCurrencyId <> aCurrencyCalculator.BaseCurrency.Id Then
                Dim anExpenseDate As Date = Date.Today
                If Properties("Service_DateStart").Value IsNot Nothing AndAlso CDate(Properties("Service_DateStart").Value) > Date.MinValue Then
                    anExpenseDate = CDate(Properties("Service_DateStart").Value)
                End If

                Properties("Expense_CurrencyRate").ManagedValue = aCurrencyCalculator.GetExchangeRate(anExpenseCurrencyId, CompanyID, anExpenseDate)
            Else
                Properties("Expense_CurrencyRate").ManagedValue = 1
            End If
        End Sub

        ''' <summary>
        ''' The input rate is a cross rate from the expense currency to the company currency. It
        ''' stays 1 when either currency is missing or when the two are the same.
        ''' </summary>
        Private Sub UpdateExpenseInputCurrencyRate()

            Dim anInputCurrencyId As Int64 = CLng(Properties("Expense_Currency_ID").Value)

            If anInputCurrencyId <> 0 AndAlso anInputCurrencyId <> CompanyCurrencyID AndAlso
               CompanyCurrencyID <> 0 Then
                Dim anExpenseDate As Date = Date.Today
                If Properties("Service_DateStart").Value IsNot Nothing AndAlso CDate(Properties("Service_DateStart").Value) > Date.MinValue Then
                    anExpenseDate = CDate(Properties("Service_DateStart").Value)
                End If

                Dim aCC As Business.ICurrencyCalculator = Business.CurrencyCalculatorFactory.Instance
                Properties("Expense_Input_CurrencyRate").ManagedValue = aCC.GetCrossRate(anInputCurrencyId, CompanyCurrencyID, CompanyID, anExpenseDate)
            Else
                Properties("Expense_Input_CurrencyRate").ManagedValue = 1
            End If
        End Sub


        ''' <summary>
        ''' Unlike the other rate methods, this one leaves the existing rate unchanged when a
        ''' currency or the company is missing. Writing the rate through Value triggers the handler
        ''' that runs UpdateCostRC.
        ''' </summary>
        Private Sub UpdateReimbursementCurrencyRate()
            Dim aReimbursementCurrencyID As Int64 = CLng(Properties("Expense_Reimbursement_Currency_ID").Value)
            Dim anExpenseCurrencyId As Int64 = CLng(Properties("Expense_Currency_ID").Value)

            If anExpenseCurrencyId <> 0 AndAlso aReimbursementCurrencyID <> 0 AndAlso CompanyID <> 0 Then
                Dim anExpenseDate As Date = Date.Today
                If Properties("Service_DateStart").Value IsNot Nothing AndAlso CDate(Properties("Service_DateStart").Value) > Date.MinValue Then
                    anExpenseDate = CDate(Properties("Service_DateStart").Value)
                End If

                Dim aCC As Business.ICurrencyCalculator = Business.CurrencyCalculatorFactory.Instance
                Properties("Expense_Reimbursement_CurrencyRate").Value = aCC.GetCrossRate(anExpenseCurrencyId, aReimbursementCurrencyID, CompanyID, anExpenseDate)
            End If
        End Sub


        Private Sub UpdateCostRC()
            Dim anExpenseReimbursementRate As Decimal = CDec(Properties("Expense_Reimbursement_CurrencyRate").Value)
            Dim aCurrencyId As Int64 = CLng(Properties("Expense_Currency_ID").Value)
            UpdateCostRCByRate(aCurrencyId, anExpenseReimbursementRate)
        End Sub

        ''' <summary>
        ''' The tax is converted into CompanyCurrencyID with the given rate, and becomes 0 when no
        ''' expense currency is set.
        ''' </summary>
        Private Sub UpdateCostTaxCCByRate(currencyID As Int64, inputRate As Decimal)
            'Update cost amount tax CC field
            If currencyID <> 0 Then
                Dim aCC As Business.ICurrencyCalculator = Business.CurrencyCalculatorFactory.Instance

                Properties("Expense_CostAmountTaxCC").ManagedValue = aCC.ChangeUsingRate(CDec(Properties("Expense_CostAmountTax").Value), currencyID, CompanyCurrencyID, inputRate)
            Else
                Properties("Expense_CostAmountTaxCC").ManagedValue = 0
            End If
        End Sub

        Private Sub UpdateCostTaxBCByRate(currencyID As Int64, rate As Decimal)
            'Update cost amount tax field in Base Currency
            If currencyID <> 0 Then
                Dim aCC As Business.ICurrencyCalculator = Business.CurrencyCalculatorFactory.Instance

                Properties("Expense_CostAmountTaxBC").ManagedValue = aCC.ChangeUsingRate(CDec(Properties("Expense_CostAmountTax").Value), currencyID, aCC.BaseCurrency.Id, rate)
            Else
                Properties("Expense_CostAmountTaxBC").ManagedValue = 0
            End If
        End Sub


        ''' <summary>
        ''' Converts the display amount, which includes tax for inclusive codes, into the
        ''' reimbursement currency. The result is 0 when either currency is missing.
        ''' </summary>
        Private Sub UpdateCostRCByRate(currencyID As Int64, rate As Decimal)
            Dim aReimbursementCurrencyID As Int64 = CLng(Properties("Expense_Reimbursement_Currency_ID").Value)
            If currencyID <> 0 AndAlso aReimbursementCurrencyID <> 0 Then
                Dim aCC As Business.ICurrencyCalculator = Business.CurrencyCalculatorFactory.Instance
                Properties("Expense_CostAmountReimbursementCurrency").ManagedValue = aCC.ChangeUsingRate(CDec(Properties("Expense_CostAmountDisplay").Value), currencyID, aReimbursementCurrencyID, rate)
            Else
                Properties("Expense_CostAmountReimbursementCurrency").ManagedValue = 0
            End If
        End Sub

        ''' <summary>
        ''' Returns at the first changed property in the general or purchase lists. OnBeforeSave
        ''' calls this once the expense is past in progress.
        ''' </summary>
        Private Function HasChangedRestrictedByExpenseStatus() As Boolean
            For Each aPropName As String In RestrictedByOwnerStatusProperties
                If Properties(aPropName).HasChanged Then
                    Return True
                End If
            Next

            For Each aPropName As String In RestrictedByOwnerStatusPurchaseProperties
                If Properties(aPropName).HasChanged Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Rejection is allowed only from submitted and only for the employee's manager. Other
        ''' users get a message and nothing changes. After saving, SetReadOnly reopens the item,
        ''' because rejected counts as editable.
        ''' </summary>
        <CallableAction(CallableActionMode.None)>
        Public Sub SetStatusRejected()

            If Not HasExpensePart Then
                Throw New InvalidOperationException("Can not change expenditure status for expense without expenditure part")
            End If

            If CLng(Properties("Expense_Status_Dimension_ID").Value) = Constants.CustomerServices.Dimensions.ExpenseStatusSubmitted.Id Then
                If HasServiceManagerRights() Then
                    Properties("Expense_Status_Dimension_ID").ManagedValue = Constants.CustomerServices.Dimensions.ExpenseStatusRejected.Id
                    Save()
                    SetReadOnly()
                Else
                    MsgBox("OnlyManagerCanApprove", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                End If

            Else
                Throw New InvalidOperationException("Wrong current expense status")
            End If

        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub SetStatusSubmitted()
            If Not HasExpensePart Then
                Throw New InvalidOperationException("Can not change expenditure status for expense without expenditure part")
            End If
            Properties("Expense_Status_Dimension_ID").ManagedValue = Constants.CustomerServices.Dimensions.ExpenseStatusSubmitted.Id
            Save()
            SetReadOnly()
        End Sub

        <CallableAction(CallableActionMode.None)>
        Public Sub SetStatusApproved()
            If Not HasExpensePart Then
                Throw New InvalidOperationException("Can not change expenditure status for expense without expenditure part")
            End If

            ' Approval keeps the status dimension as it is. It records the current user and
            ' today's date as the visa, and only the employee's manager may do this.
            If CLng(Properties("Expense_Status_Dimension_ID").Value) = Constants.CustomerServices.Dimensions.ExpenseStatusSubmitted.Id Then
                If HasServiceManagerRights() Then
                    Properties("Service_Visa_Personnel_ID").ManagedValue = Portal.User.ID
                    Properties("Service_VisaDate").ManagedValue = Date.Today
                    Save()
                    SetReadOnly()
                Else
                    MsgBox("OnlyManagerCanApprove", "Prime", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly, Nothing, "")
                End If
            Else
                Throw New InvalidOperationException("Wrong current expense status")
            End If
        End Sub

        ''' <summary>
        ''' The current user counts as a manager if they are the employee's direct manager or are
        ''' linked to the employee in terpPersonnelsPersonnels with the services flag set. Any
        ''' returned row grants the rights.
        ''' </summary>
        Private Function HasServiceManagerRights() As Boolean
            Dim aServiceOwnerId = CLng(Properties("Service_Personnel_ID").Value)
            Dim aTestCondition As String = "SELECT Personnel_Manager_Personnel_ID AS Manager_ID " &
                        "FROM terpPersonnels " &
                        "WHERE Personnel_ID = " & aServiceOwnerId & " " &
                            "AND Personnel_Manager_Personnel_ID = " & Portal.User.ID & " " &
                            "UNION ALL " &
                            "SELECT PersonnelPersonnel_Personnel_ID AS Manager_ID " &
                        "FROM terpPersonnelsPersonnels " &
                        "WHERE PersonnelPersonnel_Managed_Personnel_ID=" & aServiceOwnerId &
                            " AND PersonnelPersonnel_Services = 1" &
                            " AND PersonnelPersonnel_Personnel_ID = " & Portal.User.ID
            If GetTable(aTestCondition).RowCount > 0 Then
                Return True
            End If
            Return False
        End Function

        <CallableAction(CallableActionMode.None)>
        Public Sub SetStatusInProcess()
            If Not HasExpensePart Then
                Throw New InvalidOperationException("Can not change expenditure status for expense without expenditure part")
            End If
            ' Returning to in progress requires status submitted and no financial transfer. An
            ' expense that belongs to an expense report is refused as well.
            If CLng(Properties("Expense_Status_Dimension_ID").Value) <> Constants.CustomerServices.Dimensions.ExpenseStatusSubmitted.Id OrElse
                CLng(Properties("Expense_FinancialTransfer_ID").Value) <> 0 Then
                Throw New LocalizableException("ExpenseWrongExpenseReportStatus", "Can not edit this expense because corresponding expense report Is in readonly state")
            End If

            If CLng(Properties("Expense_ExpenseReport_ID").Value) <> 0 Then
                Throw New InvalidOperationException("Expense status cannot be changed to [In Process] if the expense is included in an expense report")
            End If

            ' Any visa recorded at approval is cleared, so a later approval starts afresh.
            If Properties("Service_Visa_Personnel_ID").Value IsNot Nothing Then
                Properties("Service_Visa_Personnel_ID").ManagedValue = Nothing
                Properties("Service_VisaDate").ManagedValue = Nothing
            End If

            Properties("Expense_Status_Dimension_ID").ManagedValue = Constants.CustomerServices.Dimensions.ExpenseStatusInProgress.Id
            Save()
            SetReadOnly()
        End Sub


        <CallableAction(CallableActionMode.None)>
        Public Overrides Sub SetStateToClosedManually()
            ' With project information, admins, project managers or project assistants may close
            ' the entry. Without it, admins or the employee's manager may.
            If m_ProjectInfo IsNot Nothing Then
                If Not Portal.User.IsAdmin AndAlso Not m_ProjectInfo.HasManagerRights AndAlso Not m_ProjectInfo.IsProjectAssistant Then
                    Throw New BW2SecurityException("No Write Permission")
                End If

            ElseIf Not Portal.User.IsAdmin AndAlso Not HasServiceManagerRights() Then
                Throw New BW2SecurityException("No Write Permission")
            End If

            Properties("Service_Status_Dimension_ID").ManagedValue = Portal.GetItemIDbyGUID("eaa73198-677f-4c85-a657-d16afdcb9155")
        End Sub


        ''' <summary>
        ''' The answer depends only on the expense status, not on the document: any source document
        ''' may be deleted only while the expense is in progress.
        ''' </summary>
        Public Function CanDeleteSourceDocument(documentID As Long) As Boolean Implements Documents.IAttachmentAccountingSourceDocument.CanDeleteSourceDocument
            Return Properties("Expense_Status_Dimension_ID").ValueAsInt64 = Constants.CustomerServices.Dimensions.ExpenseStatusInProgress.Id
        End Function

    End Class


End Namespace
