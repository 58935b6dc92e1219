' Shared base for sales and purchase documents, which picks a "Sales" or "Purchase" prefix when
' the object is created and builds every property name from that prefix. OnCreate must run before
' the prefixed accessors are used, because until then m_Prefix is Nothing and the names lose their
' prefix. During creation it adds runtime properties, copies browse GUIDs from the account
' business object, unlocks the status dimensions, applies defaults to new documents and registers
' menus. Before saving, OnBeforeSave enforces rules on the bank account and payment method,
' financial statement links, account statement origin, company activity and financial account
' currency, throwing to stop the save.
Imports OblaTec.BusinessSuite.Common.Payments
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Products
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Common
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports OblaTec.BusinessSuite.StorageLocations
Imports Nortavex.Business
Imports System.Diagnostics.CodeAnalysis

Namespace SalesPurchaseBase.Documents
    <System.ComponentModel.Description("Base class Sales- and Purchase document.")>
    Partial Public MustInherit Class DocumentBase
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Fixed identifiers for the kinds of document lines. The sales set has three discount line
        ''' kinds that the purchase set does not have.
        ''' </summary>
        Public Const GUID_SALES_LINE_SUBTOTAL As String = "cca7a878-b47d-4e41-a2e5-b859a1147deb"
        Public Const GUID_SALES_LINE_PRODUCT As String = "2302b62e-6a2e-4d5c-b2de-599054c823e8"
        Public Const GUID_SALES_LINE_PAGEBREAK As String = "2dba2c25-5469-44b1-8f3c-be8ebd1ea004"
        Public Const GUID_SALES_LINE_TEXT As String = "0c039906-b346-47de-9337-dc722dc7a5fe"
        Public Const GUID_SALES_LINE_DISCOUNTS As String = "4839bab9-7e7d-4283-8f9e-5f9f809ae2ae"
        Public Const GUID_SALES_LINE_DISCOUNT_SUBTOTAL As String = "d4dff730-df13-4574-a6c3-d61c80693d06"
        Public Const GUID_SALES_LINE_DISCOUNT_DOCUMENT As String = "02828481-72fe-4fc4-b90c-e6c9b03adcac"
        Public Const GUID_PURCHASE_LINE_SUBTOTAL As String = "7cf4fe98-6f4b-4e6a-876f-ea82ef421729"
        Public Const GUID_PURCHASE_LINE_PRODUCT As String = "0fb786a4-8f12-4287-b413-9b0b65c2b669"
        Public Const GUID_PURCHASE_LINE_PAGEBREAK As String = "4ab90e19-824d-4d4b-b281-0976ff54e19e"
        Public Const GUID_PURCHASE_LINE_TEXT As String = "47810ff4-c0b8-4ccf-bf2b-0a28b6708e36"

        Private WithEvents m_app As BW2Browser.Application
        ''' <summary>
        ''' Holds "Sales" or "Purchase", assigned once in OnCreate. Every prefixed property name
        ''' below is built from this value.
        ''' </summary>
        Private m_Prefix As String
        ''' <summary>
        ''' Cached account row for AccountTable, reloaded only when the document's account changes.
        ''' </summary>
        Private m_AccountTable As Table
        Private m_DocumentItemsCell As Integer = -1
        Private m_SuppressDocumentItemCurrencyAmountUpdate As Boolean
        Private m_CreatedFromAccountStatement As Boolean = False
        Private m_OpenLines As Integer = 0
        Private Shared ReadOnly ts As New TraceSource("Business.Logistics")

        Protected Sub New()
        End Sub

#Region "Properties"

        Private positionCalculatedCount As Int32
        Public Property SuppressDocumentItemCurrencyAmountUpdate As Boolean
            Get
                Return m_SuppressDocumentItemCurrencyAmountUpdate
            End Get
            Set(value As Boolean)
                m_SuppressDocumentItemCurrencyAmountUpdate = value
            End Set
        End Property

        ''' <summary>
        ''' Flag indicating that document has been created from financial account statement
        ''' </summary>
        Public Property CreatedFromAccountStatement As Boolean
            Get
                Return m_CreatedFromAccountStatement
            End Get
            Set(value As Boolean)
                m_CreatedFromAccountStatement = value
            End Set
        End Property

        ''' <summary>
        ''' BankAccountId related to document
        ''' </summary>
        Public ReadOnly Property BankAccountId As Long
            Get
                ' Reads the prefixed bank account property, where 0 means no bank account is set.
                ' OnBeforeSave relies on that 0 to skip its bank account checks.
                Return Properties(m_Prefix & "Document_BankAccount_ID").ValueAsInt64
            End Get
        End Property

        Public ReadOnly Property Prefix As String
            <DebuggerStepThrough()>
            Get
                Return m_Prefix
            End Get
        End Property

        Protected ReadOnly Property IsSalesPrefix() As Boolean
            Get
                ' Compares without regard to case, so it is true only after OnCreate has chosen
                ' the "Sales" prefix.
                Return String.Equals(m_Prefix, "Sales", StringComparison.InvariantCultureIgnoreCase)
            End Get
        End Property

        Public Property AccountTable() As Table
            <DebuggerStepThrough()>
            Get
                ' With no account (AccountId 0) the cache is cleared, so a later account is always
                ' loaded fresh. Otherwise the cached table is reused only while the Account_ID in
                ' its first row matches. For example, if the cache holds account 5 and the
                ' document now points to 7, the row is loaded again. A table passed to the setter
                ' survives only until its first row's Account_ID stops matching.
                If AccountId = 0 Then
                    m_AccountTable = Nothing
                    Return Nothing
                End If
                If m_AccountTable Is Nothing OrElse AccountId <> m_AccountTable.GetValueAsInt64(0, "Account_ID") Then
                    Dim str As String = "SELECT * FROM terpAccounts WHERE Account_ID = " & AccountId
                    m_AccountTable = GetTable(str)
                End If
                Return m_AccountTable
            End Get
            <DebuggerStepThrough()>
            Set(value As Table)
                m_AccountTable = value
            End Set
        End Property

        Public ReadOnly Property AccountId() As Long
            Get
                Return MyBase.Properties(m_Prefix & "Document_Account_ID").ValueAsInt64
            End Get
        End Property

        Public ReadOnly Property AccountContactId() As Long
            Get
                Return MyBase.Properties(m_Prefix & "Document_AccountContact_ID").ValueAsInt64
            End Get
        End Property

        Public ReadOnly Property ProjectId() As Long
            Get
                Return MyBase.Properties(m_Prefix & "Document_Project_ID").ValueAsInt64
            End Get
        End Property

        Public ReadOnly Property DocumentDate() As Date
            Get
                Return MyBase.Properties(Prefix & "Document_Date").ValueAsDateTime
            End Get
        End Property

        ''' <summary>
        ''' Derived documents can override this to use a separate value date.
        ''' </summary>
        Public Overridable ReadOnly Property DocumentValueDate() As Date
            Get
                'Setting default value to DocumentDate
                Return DocumentDate
            End Get
        End Property

        Public ReadOnly Property CompanyId() As Long
            Get
                Return MyBase.Properties(Prefix & "Document_Company_ID").ValueAsInt64
            End Get
        End Property

        Public ReadOnly Property CompanySiteId() As Long
            Get
                Return MyBase.Properties(Prefix & "Document_CompanySite_ID").ValueAsInt64
            End Get
        End Property

        Public ReadOnly Property CurrencyId() As Long
            Get
                Return MyBase.Properties(Prefix & "Document_Currency_ID").ValueAsInt64
            End Get
        End Property

        Public ReadOnly Property CompanyCurrencyId() As Long
            Get
                Return MyBase.Properties(Prefix & "Document_CC_Currency_ID").ValueAsInt64
            End Get
        End Property

        Public ReadOnly Property DeliveryTypeId() As Long
            Get
                Return Properties(Prefix & "Document_InvoiceDeliveryType_Dimension_ID").ValueAsInt64
            End Get
        End Property

        Public ReadOnly Property Number() As String
            Get
                Return MyBase.Properties(Prefix & "Document_Number").ValueAsString
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Returns the highest node order among the lines under one parent in this document. A
        ''' parentItemId of 0 means top-level lines, so the filter becomes "IS NULL"; for parent 42
        ''' it becomes "= 42". The query always reads the sales item table and columns, whatever the
        ''' prefix.
        ''' </summary>
        Public Function LoadItemMaxNodeOrder(ByVal parentItemId As Long) As Double
            If Me.ID = 0 Then
                'Should never pass here but in case it does we return 0 to create it as first item
                Return 0
            End If

            'Load the node order of the last document first level line
            Dim strSql As String = String.Format("SELECT MAX(SalesDocumentItem_NodeOrder) AS SalesDocumentItem_NodeOrder " & vbCrLf &
                                "FROM terpSalesDocumentsItems " & vbCrLf &
                                "WHERE SalesDocumentItem_SalesDocument_ID = {0}" & vbCrLf &
                                "AND SalesDocumentItem_Parent_SalesDocumentItem_ID {1}",
                                Me.ID, If(parentItemId = 0, " IS NULL", " = " & parentItemId))
            Return CDbl(Portal.GetTableNoCacheUpdate(strSql).GetValue(0, 0))
        End Function

        ''' <summary>
        ''' Resolves the business object that the document's account browser points to. If the
        ''' browse GUID names a group, the first ID in its comma-separated MembersID list is used,
        ''' so "12,15" gives 12, and an empty list gives Nothing. If the GUID names a single
        ''' business object, that object is returned. Any exception is swallowed and also ends in
        ''' Nothing.
        ''' </summary>
        Public Function GetAccountBusinessObjectInfo() As BusinessObjectInfo

            Try
                'retrieve the business object grpup of the first item of this document.
                Dim browseGUID As String = MyBase.Properties(Prefix & "Document_Account_ID").BrowseGUID

                If Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(browseGUID) Then

                    Dim bodIds As String = Portal.ConfigurationInfo.BusinessObjectGroupInfos(browseGUID).MembersID
                    If bodIds = "" Then Return Nothing

                    Return Portal.ConfigurationInfo.BusinessObjectInfos(CType(Split(bodIds, ","c)(0), Long))
                End If

                If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(browseGUID) Then
                    Return Portal.ConfigurationInfo.BusinessObjectInfos(browseGUID)
                End If

            Catch

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' The prefix must be set before MyBase.OnCreate and before any prefixed property is read
        ''' in this method.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            ' Only sales documents have a SalesDocument_ID property, so its presence decides the
            ' prefix.
            If Properties.Exists("SalesDocument_ID") Then
                m_Prefix = "Sales"
            Else
                m_Prefix = "Purchase"
            End If

            MyBase.OnCreate()

            'Adding runtime property to save filter value
            Properties.Add("Runtime_AutoNumberFilter", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tNone, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal)
            SetAutoNumberFilter()
            SetAutoNumber()

            ' Net amount = total − tax − rounding difference − rounding correction. For example,
            ' 119.05 − 19.00 − 0.03 − 0.02 = 100.00.
            Properties.Add("Runtime_AmountBeforeTax", BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal).ManagedValue = CDec(MyBase.Properties(m_Prefix & "Document_AmountTotal").Value) - CDec(MyBase.Properties(m_Prefix & "Document_AmountTax").Value) - CDec(MyBase.Properties(m_Prefix & "Document_AmountRoundingDiff").Value) - CDec(MyBase.Properties(m_Prefix & "Document_AmountRoundingCorrection").Value)

            Dim boi As BusinessObjectInfo = GetAccountBusinessObjectInfo()
            If boi IsNot Nothing Then
                ' For each code-added ID property named Runtime_Account_…, the matching account
                ' property's browse GUID is copied across. The substring keeps the leading
                ' underscore, so Runtime_Account_Xyz_ID on a sales document looks up
                ' "Account_Sales_Xyz_ID". Properties with no match keep their own GUID.
                For Each prop As BusinessProperty In MyBase.Properties.GetProperties()
                    If prop.AddedByCode AndAlso prop.Name.StartsWith("Runtime_Account_") AndAlso prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                        If boi.PropertyInfos.KeyExists("Account_" & m_Prefix & prop.Name.Substring("Runtime_Account".Length)) Then prop.BrowseGUID = boi.PropertyInfos("Account_" & m_Prefix & prop.Name.Substring("Runtime_Account".Length)).BrowseGUID
                    End If
                Next
            End If

            ' Allows managed updates on the four status dimensions of this document.
            MyBase.Properties(Prefix & "Document_Status_Dimension_ID").AllowManagedUpdate = True
            Properties(Prefix & "Document_Edit_Status_Dimension_ID").AllowManagedUpdate = True
            MyBase.Properties(Prefix & "Document_Delivery_Status_Dimension_ID").AllowManagedUpdate = True
            MyBase.Properties(Prefix & "Document_Invoice_Status_Dimension_ID").AllowManagedUpdate = True


            ' Only unsaved documents (ID 0) get a currency rate of 1 and then SetDefaultValues, so
            ' existing documents keep their stored rate.
            If ID = 0 Then
                MyBase.Properties(m_Prefix & "Document_CurrencyRate").ManagedValue = 1
                SetDefaultValues()
            End If

            ' The menu is added for every document, and only its Enabled state depends on the
            ' status compared below.
            Dim menu As OblaTec.BW2Browser.Tools.MenuItem = Menus.Add("AddDocumentItems", "AddDocumentItems", Prefix & "Add", "")

            'if current document status is canceled , addding document lines will be disabled from BW
            If CLng(MyBase.Properties(Prefix & "Document_Status_Dimension_ID").Value) <> Portal.GetItemIDbyGUID("b255a3d1-216c-43ec-9466-9b1942cd32de") Then
                menu.Enabled = True
            Else
                menu.Enabled = False
            End If

            menu = Nothing

            ' The base currency is taken from CurrencyCalculatorFactory each time a document is
            ' created, not stored with the document.
            Properties.Add("Runtime_Base_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tID, True, BW2Browser.Infos.PropertyInfo.ContentType.ctNormal).Value = CurrencyCalculatorFactory.Instance.BaseCurrency.Id

            Menus.Add("SetTargetDeliveryDate", "SetTargetDeliveryDate", "ClbCalendarDateTime", "")


        End Sub

        ''' <summary>
        ''' The base handler runs first. The first two blocks ignore Cancel, while the company and
        ''' currency checks run only if Cancel is still False. Every failure throws instead of
        ''' setting Cancel.
        ''' </summary>
        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            MyBase.OnBeforeSave(Cancel)

            ' Checked only when the bank account or payment detail changed, and only when both are
            ' set. The kind of financial account (bank, cash or credit card) comes from the BOID
            ' of the bank account item and selects the payment method group. Any other kind leaves
            ' groupInfo as Nothing, so that combination is always rejected.
            If (Properties(m_Prefix & "Document_BankAccount_ID").HasChanged OrElse Properties(m_Prefix & "Document_AccountPaymentDetail_ID").HasChanged) Then
                Dim paymentMethodId As Long = Properties(m_Prefix & "Document_AccountPaymentDetail_ID").ValueAsInt64
                If (BankAccountId <> 0 AndAlso paymentMethodId <> 0) Then
                    Dim bankAccountBoid As Long = Portal.GetItemBOID(BankAccountId)
                    Dim bodId As Long = Portal.GetItemBOID(paymentMethodId)

                    Dim groupInfo As Nortavex.Business.Constants.BusinessObjectGroupInfo = Nothing

                    If (bankAccountBoid = Nortavex.Business.Constants.Finance.Objects.BankAccount.Id) Then
                        groupInfo = Nortavex.Business.Constants.Finance.Groups.PaymentMethodsBankAccount
                    ElseIf (bankAccountBoid = Nortavex.Business.Constants.Finance.Objects.CashAccount.Id) Then
                        groupInfo = Nortavex.Business.Constants.Finance.Groups.PaymentMethodsCashAccount
                    ElseIf (bankAccountBoid = Nortavex.Business.Constants.Finance.Objects.CreditCardAccount.Id) Then
                        groupInfo = Nortavex.Business.Constants.Finance.Groups.PaymentMethodsCreditCardAccount
                    End If

                    If (groupInfo Is Nothing OrElse Not groupInfo.IsMember(bodId)) Then
                        Throw New BW2CancelledException("IncorrectBankAccountPaymentMethodCombination", Nothing)
                    End If
                End If
            End If

            ' Applies only when a non-zero bank account was newly chosen.
            If Properties(m_Prefix & "Document_BankAccount_ID").HasChanged AndAlso BankAccountId <> 0 Then
                ' An existing document that already has a row in
                ' terpFinancialStatementsItemsRelations cannot switch bank accounts, but only when
                ' CanBeLinkedToFinancialStatement returns true.
                If ID <> 0 AndAlso CanBeLinkedToFinancialStatement() Then
                    Dim strSql As String = "SELECT TOP 1 1 " & vbCrLf &
                                       "FROM terpFinancialStatementsItemsRelations " & vbCrLf &
                                       "WHERE FinancialStatementItemRelation_" & m_Prefix & "Document_ID = " & ID
                    If (Portal.GetTableNoCacheUpdate(strSql).RowCount > 0) Then
                        Throw New BW2CancelledException("FinancialStatementBlocksBankAccountChange", Nothing)
                    End If
                End If

                ' For new documents, the way the document was created must match the bank account
                ' restriction. Created from a statement while the account does not require it is
                ' rejected, and created normally while the account requires statement origin is
                ' rejected. Both matching cases pass.
                If ID = 0 Then
                    Dim allowCreationOnly As Boolean = BankAccountRestrictions.AllowCreatingFromAccountStatementOnly(Portal, UniqueId.Boid, BankAccountId)
                    If CreatedFromAccountStatement AndAlso Not allowCreationOnly Then
                        Throw New Nortavex.LocalizableException("DocumentCanBeCreatedFromAccountStatementOnly", "Document can be created only from financial account statement")
                    ElseIf Not CreatedFromAccountStatement AndAlso allowCreationOnly Then
                        Throw New Nortavex.LocalizableException("DocumentCanNotBeCreatedFromAccountStatement", "Document cannot be created from financial account statement")
                    End If
                End If
            End If

            ' If the cache lookup fails, the error is logged and the company is treated as
            ' inactive, so the save is refused rather than allowed.
            If Not Cancel AndAlso CompanyId <> 0 Then
                Dim activeCompany As Boolean = False
                Try
                    activeCompany = Me.Portal.Cache.GetItemBoolean(Me.CompanyId, "[{Company_Active}]")
                Catch ex As Exception
                    Me.Portal.Trace.Log(ex, "Failed to check company activity property from cache")
                    activeCompany = False
                End Try

                If Not activeCompany Then
                    Throw New BW2CancelledException("SalesPurchaseDocumentInactiveCompany", Nothing)
                End If
            End If

            If (Not Cancel AndAlso Not CheckFinancialAccountCurrencyIsValid()) Then
                Throw New BW2CancelledException("FinancialAccountCheckCurrency", Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Returns False only when the registry flag is on and the financial account's currency
        ''' differs from the document currency. For example, with the flag on, account currency 3
        ''' and document currency 5, the result is False and OnBeforeSave throws. With the flag off,
        ''' it always returns True.
        ''' </summary>
        Protected Overridable Function CheckFinancialAccountCurrencyIsValid() As Boolean
            If (Nortavex.Business.Constants.Finance.Registry.ValidateFinancialAccountCurrency.Value AndAlso Me.Portal.Cache.GetItemID(CLng(Me.Properties(m_Prefix & "Document_FinancialAccount_ID").Value), "[{FinancialAccount_Currency_ID}]") <> CLng(Me.Properties(m_Prefix & "Document_Currency_ID").Value)) Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Returns True here; derived classes may override it.
        ''' </summary>
        Protected Overridable Function IsBankAccountSecurityCheckRequired() As Boolean
            Return True
        End Function

#End Region

    End Class

End Namespace
