' Edits a single financial document as one debit/credit booking pair, exposing the pair as
' Runtime_* properties on the document form. OnCreate defines these properties and, for a saved
' document, loads them from the document's two accounting entries, with row 0 always the debit
' entry and row 1 the credit entry. Property-change handlers keep the converted amounts, tax
' amount, tax code and projected account balances in step. On save, SetEntryProperties writes the
' fields back into the two entries. Release, transitory marking and the automatic reversing
' document are handled by SetStatusReleased, CreateTransitoryReversingFinancialDocument and
' SetStatusInProcess, which guard each other through the reversing-document lookup.
Option Strict On
Option Explicit On
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Business
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports Nortavex.Business.Constants.Common.Objects
Imports OblaTec.BW2Browser.Enumerations

Imports Nortavex.Business

Namespace Financials.Documents
''' <summary>
''' Keeps its editable state in Runtime_* properties that exist only on this form; the persisted
''' data lives in two AccountingEntry items per document, one per accounting side.
''' </summary>
Public Class SingleDocument
    Inherits FinancialDocumentBase
    ''' <summary>
    ''' Defines supported transitory types
    ''' </summary>
    Public Enum TransitoryType As Integer
        ''' <summary>
        ''' Default non-transitory document
        ''' </summary>
        NonTransitory = 0
        ''' <summary>
        ''' Transitory document
        ''' </summary>
        Transitory = 1
        ''' <summary>
        ''' Offsetting document which was created automatically when its source transitory document is in Released status
        ''' </summary>
        Reversing = 2
    End Enum
    ''' <summary>
    ''' If this document is a transitory reversing document, posted as an offset for the transitory financial document
    ''' </summary>
    Public ReadOnly Property IsTransitoryReversing() As Boolean
        Get
            Return Properties("FinancialDocument_Transitory").ValueAsInt32 = TransitoryType.Reversing
        End Get
    End Property
    ''' <summary>
    ''' If this document is a normal transitory document posted as an initial one
    ''' </summary>
    Public ReadOnly Property IsTransitory As Boolean
        Get
            Return Properties("FinancialDocument_Transitory").ValueAsInt32 = TransitoryType.Transitory
        End Get
    End Property

    ''' <summary>
    ''' Passed to TaxCalculator below; callers check Runtime_Taxcode_ID.IsEmpty before relying on
    ''' it.
    ''' </summary>
    Public ReadOnly Property TaxcodeId As Long
        Get
            Return Properties("Runtime_Taxcode_ID").ValueAsInt64
        End Get
    End Property

    ''' <summary>
    ''' Field suffixes shared by the document and its entries: SetEntryProperties copies Runtime_X
    ''' to FinancialDocumentItem_X, and GetEntryProperties copies it back.
    ''' </summary>
    Private props As String() = {"Currency_ID", "Input_CurrencyRate"}
    ''' <summary>
    ''' Holds the document's accounting entries, ordered so row 0 is the debit entry and row 1 the
    ''' credit entry; it stays Nothing for a new document until OnSaveInternal loads it.
    ''' </summary>
    Private m_t As Table
    ''' <summary>
    ''' Account balances read from the database without this document's amount;
    ''' UpdateFinancialAccountBalance adds the current amount to these to get the displayed balance.
    ''' </summary>
    Private m_OldDebitBalance As Decimal
    Private m_OldCreditBalance As Decimal
    ''' <summary>
    ''' Stays False while OnCreate loads values, so the balance branches of OnPropertyChanged and
    ''' UpdateFinancialAccountBalance do nothing until loading is done.
    ''' </summary>
    Private m_UpdateBalances As Boolean

    ''' <summary>
    ''' Created first in OnCreate, because the tax update methods that property changes trigger call
    ''' into it.
    ''' </summary>
    Private taxcodeService As SingleDocumentTaxcodeService

    Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
        MyBase.OnControlEvent(sender, e)

        Select Case e.Name
            Case "Click"
                ' The click check needs both accounts and a text; any one missing shows a message
                ' and nothing is stored.
                Dim DebitID As Long = Properties("Runtime_Debit_FinancialAccount_ID").ValueAsInt64
                Dim CreditID As Long = Properties("Runtime_Credit_FinancialAccount_ID").ValueAsInt64
                Dim text As String = Properties("FinancialDocument_Text").ValueAsString
                If DebitID = 0 OrElse CreditID = 0 OrElse String.IsNullOrEmpty(text) Then
                    Me.MsgBox("MissingFieldInformation", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                Else
                    Dim textFinDocService = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Finance.IFinancialDocumentTextService)(Nothing)
                    ' .Result blocks until the asynchronous save finishes; False means this text,
                    ' debit and credit combination was already stored.
                    Dim saved = textFinDocService.SaveTextAsync(text, DebitID, CreditID).Result
                    If Not saved Then
                        ShowInformation(Of IInteractive)("BookingTextCombinationAlreadyInDB", "Prime", False, Nothing)
                    End If
                End If
            Case Else : Return
        End Select
    End Sub

    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        ' Created before any property is added or loaded, so later change events can already
        ' resolve tax codes.
        Me.taxcodeService = New SingleDocumentTaxcodeService(Portal)

        With Properties.Add("Runtime_Debit_FinancialAccount_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            .BrowseGUID = "87aeda5d-8bc8-4eeb-aa12-5c2e18f9ba2b"
            ' Offers only accounts that are open for manual entries; the credit account below uses
            ' the same rule.
            .UserValidationRuleSQL = "(FinancialAccount_NotForManualEntries = 0)"
            .RequiresValue = True
            .MustNotSave = False
        End With
        With Properties.Add("Runtime_Credit_FinancialAccount_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            .BrowseGUID = "87aeda5d-8bc8-4eeb-aa12-5c2e18f9ba2b"
            .UserValidationRuleSQL = "(FinancialAccount_NotForManualEntries = 0)"
            .RequiresValue = True
            .MustNotSave = False
        End With

        With Properties.Add("Runtime_AmountDisplay", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal)
            .RequiresValue = True
            .MustNotSave = False
            ' Negative amounts are rejected; the booking direction comes from the debit and credit
            ' accounts, not from the sign.
            .MinValue = "0"
        End With
        With Properties.Add("Runtime_AmountDisplayCC", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal)
            .RequiresValue = True
            .MustNotSave = False
        End With
        Properties.Add("Runtime_AmountTax", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal)
        Properties.Add("Runtime_AmountTaxCC", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal)

        With Properties.Add("Runtime_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            .BrowseGUID = "f868ae80-3f70-408a-84ed-080733bd1af5"
            .RequiresValue = True
            .MustNotSave = False
        End With
        With Properties.Add("Runtime_Input_CurrencyRate", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal)
            .RequiresValue = True
            .MustNotSave = False
        End With
        With Properties.Add("Runtime_Taxcode_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            .BrowseGUID = "ac3696fc-f1f5-42bd-b91e-e0aa828060be"
            .MustNotSave = False
            .UserValidationRuleSQL = "(Taxcode_CompanyRelationFilterActive=0 OR [{FinancialDocument_Company_ID}] IN (SELECT ItemSecuritySetting_Related_Item_ID FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_BOID = [{GetItemIDByGuid(cb143c50-ef3d-4b04-aafa-86d00e311519)}] AND ItemSecuritySetting_Item_ID=Taxcode_ID))"
            ' Fixed when the form is created; the FinancialDocument_Transitory change handler
            ' updates it if the type changes later.
            .ReadOnly = Me.IsTransitory OrElse Me.IsTransitoryReversing
        End With
        With Properties.Add("Runtime_Tax_AccountingSide_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            .BrowseGUID = "93e490a6-4d1e-4202-9377-247b9c1efaca"
            .MustNotSave = False
        End With

        With Properties.Add("Runtime_Debit_CostUnit_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            .BrowseGUID = "538dabd9-d0fb-4d49-89b1-f0b3a3fe3fae"
            .UserValidationRuleSQL = "[{SQLTemplate.CostUnit.UserValidationRuleInSingleDocument}]"
            .MustNotSave = False
        End With
        With Properties.Add("Runtime_Debit_BusinessUnit_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            .BrowseGUID = "2d049165-e6de-4f51-8c24-a9b3d80b887d"
            .MustNotSave = False
        End With
        With Properties.Add("Runtime_Debit_ProfitCenter_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            .BrowseGUID = "986a0bd4-0141-41b0-b0d7-321aecd96a3f"
            .MustNotSave = False
        End With
        With Properties.Add("Runtime_Debit_Project_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            .BrowseGUID = "37fb636f-8d25-44f6-ac07-ca80c335963e"
            .MustNotSave = False
        End With
        With Properties.Add("Runtime_Debit_Personnel_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            .BrowseGUID = "bf18e7d7-ffc0-4899-bb91-76b7411fdb6e"
            .MustNotSave = False
        End With

        With Properties.Add("Runtime_Credit_CostUnit_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            .BrowseGUID = "538dabd9-d0fb-4d49-89b1-f0b3a3fe3fae"
            .UserValidationRuleSQL = "[{SQLTemplate.CostUnit.UserValidationRuleInSingleDocument}]"
            .MustNotSave = False
        End With
        With Properties.Add("Runtime_Credit_BusinessUnit_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            .BrowseGUID = "2d049165-e6de-4f51-8c24-a9b3d80b887d"
            .MustNotSave = False
        End With
        With Properties.Add("Runtime_Credit_ProfitCenter_Dimension_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            .BrowseGUID = "986a0bd4-0141-41b0-b0d7-321aecd96a3f"
            .MustNotSave = False
        End With
        With Properties.Add("Runtime_Credit_Project_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            .BrowseGUID = "37fb636f-8d25-44f6-ac07-ca80c335963e"
            .MustNotSave = False
        End With
        With Properties.Add("Runtime_Credit_Personnel_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)
            .BrowseGUID = "bf18e7d7-ffc0-4899-bb91-76b7411fdb6e"
            .MustNotSave = False
        End With

        Properties.Add("Runtime_Debit_Balance", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal)
        Properties.Add("Runtime_Credit_Balance", BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal)

        With Properties.Item("FinancialDocument_Company_ID")
            ' Each appended template narrows the selectable companies further, so a company must
            ' pass every condition to be valid.
            .UserValidationRuleSQL += " AND [{SQLTemplate.SingleDocuments.WhereCompanyAllowFinancialAcccounts}]"
            .UserValidationRuleSQL += " AND [{SQLTemplate.SingleDocuments.WhereCompanyAllowCostUnits}]"
            .UserValidationRuleSQL += " AND [{SQLTemplate.SingleDocuments.WhereCompanyAllowTaxcodes}]"
        End With

        With Properties.Item("FinancialDocument_CompanySite_ID")
            .UserValidationRuleSQL += " AND [{SQLTemplate.SingleDocuments.WhereCompanyAllowCostUnits}] AND [{SQLTemplate.SingleDocuments.WhereCompanySiteAllowCostUnits}]"
        End With

        ' A new document has no entries, so only the currency gets a default; balances are enabled
        ' right away because there is nothing left to load.
        If ID = 0 Then
            Properties.Item("Runtime_Currency_ID").Value = GetCompanyCurrency()
            m_UpdateBalances = True
        Else
            Dim orderBy As String = ""
            ' Both IDs are resolved at run time, so the sort direction is chosen to put the
            ' debit-side ID (the one SetEntryProperties writes on debit entries) in row 0. For
            ' example, if the debit side resolves to 5 and the credit side to 3, DESC gives 5 then
            ' 3; if the order is reversed, ascending does the same.
            Dim nTypeId As Long = Portal.GetItemIDbyGUID("b671e898-f6eb-43e4-ba29-dc21b21340d0")
            Dim nTypeDebit As Long = Portal.GetItemIDbyGUID("6224a7b7-44fb-4b6d-8608-f0e71165abe5")
            If (nTypeDebit < nTypeId) Then orderBy = " DESC"
            m_t = GetTable("SELECT * FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_FinancialDocument_ID=" & CStr(ID) & " AND FinancialDocumentItem_BOID=" & CStr(Nortavex.Business.Constants.Finance.Objects.AccountingEntry.Id) & " ORDER BY FinancialDocumentItem_AccountingSide_Dimension_ID" & orderBy)
            ' ManagedValue is used while loading, unlike the Value assignments made later in the
            ' handlers.
            Properties("Runtime_Currency_ID").ManagedValue = m_t.GetValue(0, "FinancialDocumentItem_Currency_ID")
            Properties("Runtime_Input_CurrencyRate").ManagedValue = m_t.GetValue(0, "FinancialDocumentItem_Input_CurrencyRate")
            Properties("Runtime_Debit_FinancialAccount_ID").ManagedValue = m_t.GetValue(0, "FinancialDocumentItem_FinancialAccount_ID")
            Properties("Runtime_Debit_CostUnit_ID").ManagedValue = m_t.GetValue(0, "FinancialDocumentItem_CostUnit_ID")
            Properties("Runtime_Debit_BusinessUnit_Dimension_ID").ManagedValue = m_t.GetValue(0, "FinancialDocumentItem_BusinessUnit_Dimension_ID")
            Properties("Runtime_Debit_ProfitCenter_Dimension_ID").ManagedValue = m_t.GetValue(0, "FinancialDocumentItem_ProfitCenter_Dimension_ID")
            Properties("Runtime_Debit_Project_ID").ManagedValue = m_t.GetValue(0, "FinancialDocumentItem_Project_ID")
            Properties("Runtime_Debit_Personnel_ID").ManagedValue = m_t.GetValue(0, "FinancialDocumentItem_Personnel_ID")

            Properties("Runtime_Credit_FinancialAccount_ID").ManagedValue = m_t.GetValue(1, "FinancialDocumentItem_FinancialAccount_ID")
            Properties("Runtime_Credit_CostUnit_ID").ManagedValue = m_t.GetValue(1, "FinancialDocumentItem_CostUnit_ID")
            Properties("Runtime_Credit_BusinessUnit_Dimension_ID").ManagedValue = m_t.GetValue(1, "FinancialDocumentItem_BusinessUnit_Dimension_ID")
            Properties("Runtime_Credit_ProfitCenter_Dimension_ID").ManagedValue = m_t.GetValue(1, "FinancialDocumentItem_ProfitCenter_Dimension_ID")
            Properties("Runtime_Credit_Project_ID").ManagedValue = m_t.GetValue(1, "FinancialDocumentItem_Project_ID")
            Properties("Runtime_Credit_Personnel_ID").ManagedValue = m_t.GetValue(1, "FinancialDocumentItem_Personnel_ID")


            ' Only the entry on the tax side carries the tax code, and it also carries the plain
            ' amount, while the other entry may include the tax. So the amount is read from the
            ' taxed row, or from row 1 when neither row has a tax code.
            Dim taxId As Long = CLng(m_t.GetValue(0, "FinancialDocumentItem_Taxcode_ID"))
            If taxId = 0 Then
                Properties("Runtime_AmountDisplay").ManagedValue = m_t.GetValue(1, "FinancialDocumentItem_AmountDisplay")
                taxId = CLng(m_t.GetValue(1, "FinancialDocumentItem_Taxcode_ID"))
                If taxId <> 0 Then
                    Properties("Runtime_Taxcode_ID").ManagedValue = taxId
                    Properties("Runtime_Tax_AccountingSide_ID").RequiresValue = True
                    ' The tax code was found on the credit entry, so the tax side is set to the
                    ' credit-side ID.
                    Properties("Runtime_Tax_AccountingSide_ID").ManagedValue = Portal.GetItemIDbyGUID("6224a7b7-44fb-4b6d-8608-f0e71165abe5")
                End If
            Else
                Properties("Runtime_Taxcode_ID").ManagedValue = taxId
                Properties("Runtime_AmountDisplay").ManagedValue = m_t.GetValue(0, "FinancialDocumentItem_AmountDisplay")

                Properties("Runtime_Tax_AccountingSide_ID").RequiresValue = True
                ' The tax code was found on the debit entry (row 0), so the tax side is set to the
                ' debit-side ID.
                Properties("Runtime_Tax_AccountingSide_ID").ManagedValue = Portal.GetItemIDbyGUID("b671e898-f6eb-43e4-ba29-dc21b21340d0")
            End If

            ' Reads currency and rate again, this time from row 1, so row 1's values replace the
            ' ones set from row 0 above.
            GetEntryProperties(m_t)
            ' Balances are enabled only after every loaded value is in place.
            m_UpdateBalances = True
            Dim FinancialEntriesIDs As String
            If m_t Is Nothing Then
                FinancialEntriesIDs = "0"
            Else
                ' Produces a list of the two entry IDs, for example "101,102", which is passed to
                ' the balance query for this document.
                FinancialEntriesIDs = CStr(CLng(m_t.GetValue(0, "FinancialDocumentItem_ID"))) & "," & CStr(CLng(m_t.GetValue(1, "FinancialDocumentItem_ID")))
            End If
            m_OldDebitBalance = GetFinancialAccountBalance(CType(Properties("FinancialDocument_Company_ID").Value, Long), CType(Properties("Runtime_Debit_FinancialAccount_ID").Value, Long), ID, CType(Properties("FinancialDocument_Source_FinancialDocument_ID").Value, Long), FinancialEntriesIDs, Nothing, "FAC")
            m_OldCreditBalance = GetFinancialAccountBalance(CType(Properties("FinancialDocument_Company_ID").Value, Long), CType(Properties("Runtime_Credit_FinancialAccount_ID").Value, Long), ID, CType(Properties("FinancialDocument_Source_FinancialDocument_ID").Value, Long), FinancialEntriesIDs, Nothing, "FAC")
            ' Computes the initial displayed balances as the stored balance plus this document's
            ' amount.
            UpdateFinancialAccountBalances()
        End If

        With Properties.Add("Runtime_IsTransitory", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean)
            ' Suppressed so the initial value does not run the Runtime_IsTransitory handler, which
            ' would write FinancialDocument_Transitory back; the previous setting is restored even
            ' on error.
            Dim oldSuppressPropertyChanged As Boolean = Me.SuppressPropertyChanged
            Try
                Me.SuppressPropertyChanged = True
                .ManagedValue = Me.IsTransitory OrElse Me.IsTransitoryReversing
                ' The transitory checkbox can be changed only before the first save; OnBeforeSave
                ' also rejects a changed transitory flag on existing documents.
                .ReadOnly = ID <> 0
            Finally
                Me.SuppressPropertyChanged = oldSuppressPropertyChanged
            End Try
        End With

        ' Clears change tracking after loading, so the values set above do not count as user
        ' changes.
        Me.MarkAsUnchanged()
    End Sub


    Protected Overrides Sub SetReadOnly()
        MyBase.SetReadOnly()

        ' A reversing document is generated from its transitory source, so it cannot be edited or
        ' copied.
        If Me.IsTransitoryReversing Then
            [ReadOnly] = True
            Menus("Edit").Enabled = False
            Menus("CopyAndEdit").Enabled = False
        End If

        If Me.IsTransitory OrElse Me.IsTransitoryReversing Then
            Properties("FinancialDocument_Investment").ReadOnly = True
        End If
    End Sub

    Protected Overrides Sub OnFillToolBar()
        MyBase.OnFillToolBar()

        If [ReadOnly] Then
            ' Inserts Copy-and-edit at toolbar position 0, so a read-only document can still be
            ' used as a template.
            Host.ToolBar.Add(Menus("CopyAndEdit"), True, 0)
        End If
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()

        With Properties("Runtime_Tax_AccountingSide_ID")
            ' The tax side is only meaningful when a tax code is set, so its control is disabled
            ' otherwise.
            If Properties("Runtime_Taxcode_ID").IsEmpty Then
                .FindControl.Enabled = False
            Else
                .FindControl.Enabled = True
            End If
        End With

        If CLng(Properties("FinancialDocument_Status_Dimension_ID").Value) = FinancialDocumentStatus.ID.InProcess Then Properties("FinancialDocument_Date").FindControl.SetFocus()

        ' If either entry is linked to a financial transfer (nonzero ID), the fields that define
        ' the booking are locked, while text and dimensions stay editable.
        If Not [ReadOnly] AndAlso Not m_t Is Nothing Then
            If CLng(m_t.GetValue(0, "FinancialDocumentItem_FinancialTransfer_ID")) <> 0 OrElse CLng(m_t.GetValue(1, "FinancialDocumentItem_FinancialTransfer_ID")) <> 0 Then
                Properties("Runtime_AmountDisplay").ReadOnly = True
                Properties("Runtime_Tax_AccountingSide_ID").ReadOnly = True
                Properties("Runtime_Taxcode_ID").ReadOnly = True
                Properties("Runtime_Currency_ID").ReadOnly = True
                Properties("Runtime_Input_CurrencyRate").ReadOnly = True
                Properties("Runtime_Debit_FinancialAccount_ID").ReadOnly = True
                Properties("Runtime_Credit_FinancialAccount_ID").ReadOnly = True
                Properties("FinancialDocument_Date").ReadOnly = True
            End If
        End If

        If Me.IsTransitoryReversing Then
            Dim ic As InputControl = TryCast(Properties("Runtime_IsTransitory").FindControl(), InputControl)
            If ic IsNot Nothing Then
                ' Marks reversing documents visibly by appending "(-)" to the transitory checkbox
                ' caption.
                ic.CurrentCaption += "(-)"
            End If
        End If
    End Sub

    Protected Overrides Sub OnPropertyValidate(sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
        MyBase.OnPropertyValidate(sender, NewValue, cancel)

        Select Case sender.Name
            Case "Runtime_AmountDisplay"
                Dim amount As Decimal = CType(NewValue, Decimal)
                ' Zero skips rounding; a missing currency falls back to the base currency for the
                ' rounding rules.
                If amount = 0D Then Return
                Dim currencyId = CType(Properties("Runtime_Currency_ID").Value, Long)
                If currencyId = 0 Then currencyId = CurrencyCalculatorFactory.Instance.BaseCurrency.Id
                Dim ammountResult = CurrencyCalculatorFactory.Instance.RoundAccountingAmount(amount, currencyId)
                ' The value is replaced only when rounding changed it, so an already correctly
                ' rounded amount is kept as entered.
                If ammountResult.Difference = 0D Then Return
                NewValue = ammountResult.Value
            Case "Runtime_Taxcode_ID"
                If Me.IsTransitory Then
                    ' Transitory documents never carry a tax code; any value entered is changed to
                    ' Nothing.
                    NewValue = Nothing
                End If
            Case "FinancialDocument_Date"
                If Me.IsTransitory Then
                    Dim accPeriod = m_CompanyAccountingPeriods.GetPeriodByDate(CDate(NewValue))
                    If accPeriod IsNot Nothing Then
                        ' Transitory documents are always dated on the last day of the accounting
                        ' period that contains the chosen date; outside any period the date is
                        ' kept as entered.
                        NewValue = accPeriod.DateEnd
                    End If
                End If
            Case "FinancialDocument_Transitory"
                ' On a saved document a transitory flag cannot be cleared, for example Transitory
                ' 1 to 0 is cancelled. CBool treats 1 and 2 alike, so a change between nonzero
                ' values passes.
                If CBool(sender.Value) AndAlso ID <> 0 AndAlso Not CBool(NewValue) Then
                    cancel = True
                End If
        End Select
    End Sub

    Protected Overrides Sub OnPropertyChanged(sender As BusinessProperty, OldValue As Object)
        MyBase.OnPropertyChanged(sender, OldValue)
        Select Case sender.Name
            Case "Runtime_Currency_ID"
                ' A currency change always takes the cross rate for the document date and company;
                ' the rate is editable only for foreign currencies.
                Properties("Runtime_Input_CurrencyRate").Value = CurrencyCalculatorFactory.Instance.GetCrossRate(CType(sender.Value, Long), GetCompanyCurrency(), CompanyId, DocumentDate)
                If CLng(Properties("Runtime_Currency_ID").Value) = GetCompanyCurrency() Then
                    Properties("Runtime_Input_CurrencyRate").ReadOnly = True
                Else
                    Properties("Runtime_Input_CurrencyRate").ReadOnly = False
                End If

                UpdateFinancialAccountBalances()
            Case "Runtime_Input_CurrencyRate"
                ' Rate and amount changes both recompute the company-currency amount from
                ' Runtime_AmountDisplay with the current rate.
                Properties("Runtime_AmountDisplayCC").Value = CurrencyCalculatorFactory.Instance.ChangeUsingRate(CDec(Properties("Runtime_AmountDisplay").Value),
                                                                                                                 CLng(Properties("Runtime_Currency_ID").Value),
                                                                                                                 GetCompanyCurrency(),
                                                                                                                 CDec(Properties("Runtime_Input_CurrencyRate").Value))
                UpdateAmountTaxCC()
                UpdateFinancialAccountBalances()
            Case "Runtime_AmountDisplay"
                Properties("Runtime_AmountDisplayCC").Value = CurrencyCalculatorFactory.Instance.ChangeUsingRate(CDec(Properties("Runtime_AmountDisplay").Value),
                                                                                                                 CLng(Properties("Runtime_Currency_ID").Value),
                                                                                                                 GetCompanyCurrency(),
                                                                                                                 CDec(Properties("Runtime_Input_CurrencyRate").Value))
                ' Tax follows the amount; UpdateAmountTaxCC is not called directly here but from
                ' the Runtime_AmountTax case.
                UpdateAmountTax()
                UpdateFinancialAccountBalances()
            Case "Runtime_AmountTax"
                UpdateAmountTaxCC()
            Case "Runtime_Taxcode_ID"
                Dim taxcode As BusinessProperty = Properties("Runtime_Tax_AccountingSide_ID")
                Dim t As Control = taxcode.FindControl
                ' An empty tax code makes the tax side optional and disables its control; a set
                ' code requires it.
                If Properties(sender.Name).IsEmpty Then
                    taxcode.RequiresValue = False
                    If t IsNot Nothing Then t.Enabled = False
                Else
                    If t IsNot Nothing Then t.Enabled = True
                    taxcode.RequiresValue = True
                End If
                ' Order matters: the side is resolved before the tax amount, and balances last,
                ' because the balance calculation reads both.
                UpdateTaxCodeAccountingSide()
                UpdateAmountTax()
                UpdateFinancialAccountBalances()
            Case "Runtime_Tax_AccountingSide_ID"
                UpdateFinancialAccountBalances()
            Case "Runtime_Debit_FinancialAccount_ID"
                If m_UpdateBalances Then
                    Dim FinancialEntriesIDs As String
                    ' With no account the stored balance is zero; otherwise it is reloaded for the
                    ' newly chosen account.
                    If Properties("Runtime_Debit_FinancialAccount_ID").IsEmpty Then
                        m_OldDebitBalance = 0D
                    Else
                        If m_t Is Nothing Then
                            FinancialEntriesIDs = "0"
                        Else
                            FinancialEntriesIDs = CStr(CLng(m_t.GetValue(0, "FinancialDocumentItem_ID"))) & "," & CStr(CLng(m_t.GetValue(1, "FinancialDocumentItem_ID")))
                        End If
                        m_OldDebitBalance = GetFinancialAccountBalance(CType(Properties("FinancialDocument_Company_ID").Value, Long), CType(Properties("Runtime_Debit_FinancialAccount_ID").Value, Long), ID, CType(Properties("FinancialDocument_Source_FinancialDocument_ID").Value, Long), FinancialEntriesIDs, Nothing, "FAC")
                    End If
                    ' Changing an account can allow or forbid tax, so the tax code is re-derived
                    ' from the account pair before the balance is recomputed.
                    UpdateTaxCodeByFinancialAccounts()
                    UpdateFinancialAccountBalance(Properties("Runtime_Debit_Balance"))
                    ' Booking text is refilled only for a document shown in the UI.
                    If Me.Visible Then FillBookingText(True)
                End If
            Case "Runtime_Credit_FinancialAccount_ID"
                If m_UpdateBalances Then
                    Dim FinancialEntriesIDs As String
                    If Properties("Runtime_Credit_FinancialAccount_ID").IsEmpty Then
                        m_OldCreditBalance = 0D
                    Else
                        If m_t Is Nothing Then
                            FinancialEntriesIDs = "0"
                        Else
                            FinancialEntriesIDs = CStr(CLng(m_t.GetValue(0, "FinancialDocumentItem_ID"))) & "," & CStr(CLng(m_t.GetValue(1, "FinancialDocumentItem_ID")))
                        End If
                        m_OldCreditBalance = GetFinancialAccountBalance(CType(Properties("FinancialDocument_Company_ID").Value, Long), CType(Properties("Runtime_Credit_FinancialAccount_ID").Value, Long), ID, CType(Properties("FinancialDocument_Source_FinancialDocument_ID").Value, Long), FinancialEntriesIDs, Nothing, "FAC")
                    End If
                    UpdateTaxCodeByFinancialAccounts()
                    UpdateFinancialAccountBalance(Properties("Runtime_Credit_Balance"))
                    If Me.Visible Then FillBookingText(True)
                End If

            Case "FinancialDocument_Company_ID"
                ' Resets the currency to the company's currency only for a document with no source
                ' and no amount yet. CLng rounds, so an amount of 0.4 or 0.5 still counts as zero,
                ' while 0.6 does not.
                If Properties("FinancialDocument_Source_FinancialDocument_ID").IsEmpty AndAlso Properties.Exists("Runtime_AmountDisplay") AndAlso CLng(Properties("Runtime_AmountDisplay").Value) = 0 Then Properties("Runtime_Currency_ID").Value = GetCompanyCurrency()

                Properties("Runtime_Input_CurrencyRate").Value = CurrencyCalculatorFactory.Instance.GetCrossRate(CType(Properties("Runtime_Currency_ID").Value, Long), GetCompanyCurrency(), CompanyId, DocumentDate)

                ' A different company changes the balance basis, so both stored balances are
                ' reloaded for whichever accounts are set.
                If m_UpdateBalances Then
                    Dim FinancialEntriesIDs As String
                    If Not Properties("Runtime_Debit_FinancialAccount_ID").IsEmpty Then
                        If m_t Is Nothing Then
                            FinancialEntriesIDs = "0"
                        Else
                            FinancialEntriesIDs = CStr(CLng(m_t.GetValue(0, "FinancialDocumentItem_ID"))) & "," & CStr(CLng(m_t.GetValue(1, "FinancialDocumentItem_ID")))
                        End If
                        m_OldDebitBalance = GetFinancialAccountBalance(CType(Properties("FinancialDocument_Company_ID").Value, Long), CType(Properties("Runtime_Debit_FinancialAccount_ID").Value, Long), ID, CType(Properties("FinancialDocument_Source_FinancialDocument_ID").Value, Long), FinancialEntriesIDs, Nothing, "FAC")
                        UpdateFinancialAccountBalance(Properties("Runtime_Debit_Balance"))
                    End If
                    If Not Properties("Runtime_Credit_FinancialAccount_ID").IsEmpty Then
                        If m_t Is Nothing Then
                            FinancialEntriesIDs = "0"
                        Else
                            FinancialEntriesIDs = CStr(CLng(m_t.GetValue(0, "FinancialDocumentItem_ID"))) & "," & CStr(CLng(m_t.GetValue(1, "FinancialDocumentItem_ID")))
                        End If
                        m_OldCreditBalance = GetFinancialAccountBalance(CType(Properties("FinancialDocument_Company_ID").Value, Long), CType(Properties("Runtime_Credit_FinancialAccount_ID").Value, Long), ID, CType(Properties("FinancialDocument_Source_FinancialDocument_ID").Value, Long), FinancialEntriesIDs, Nothing, "FAC")
                        UpdateFinancialAccountBalance(Properties("Runtime_Credit_Balance"))
                    End If
                End If
            Case "FinancialDocument_Date"
                ' Date changes on hidden documents, such as those built by CreateSingleDocument,
                ' leave rate and balances as they are.
                If Not Visible Then Return
                ' The read-only flag doubles as the "company currency" marker set in the currency
                ' handler, so a fixed rate is not overwritten.
                If Not Properties("Runtime_Input_CurrencyRate").ReadOnly Then Properties("Runtime_Input_CurrencyRate").Value = CurrencyCalculatorFactory.Instance.GetCrossRate(CType(Properties("Runtime_Currency_ID").Value, Long), GetCompanyCurrency(), CompanyId, DocumentDate)
                UpdateFinancialAccountBalances()
            Case "Runtime_IsTransitory"
                ' The reversing type is owned by CreateTransitoryReversingFinancialDocument, so
                ' the checkbox never changes it.
                If IsTransitoryReversing Then Return
                If CBool(sender.Value) Then
                    Properties("FinancialDocument_Transitory").Value = TransitoryType.Transitory
                Else
                    Properties("FinancialDocument_Transitory").Value = TransitoryType.NonTransitory
                End If
            Case "FinancialDocument_Transitory"
                If Me.IsTransitory Then
                    'Remove a current Tax account on a Financial Document set it to Transitory
                    Properties("Runtime_Taxcode_ID").ManagedValue = Nothing
                    ' Also moves the date to the end of its period when the document becomes
                    ' transitory, matching the rule in OnPropertyValidate.
                    Dim accPeriod = m_CompanyAccountingPeriods.GetPeriodByDate(Me.DocumentDate)
                    If accPeriod IsNot Nothing Then
                        Properties("FinancialDocument_Date").Value = accPeriod.DateEnd
                    End If
                End If
                Properties("Runtime_Taxcode_ID").ReadOnly = Me.IsTransitory
                ' Any nonzero transitory type, reversing included, locks the investment flag and
                ' resets it.
                Properties("FinancialDocument_Investment").SetReadOnlyAndResetValue(sender.ValueAsInt32 <> 0, False)
            Case "FinancialDocument_Investment"
                ' An investment document must name a maintenance object; OnBeforeSave enforces
                ' this.
                Properties("FinancialDocument_MaintenanceObject_ID").RequiresValue = sender.ValueAsBoolean
        End Select
    End Sub

    Protected Overridable Sub UpdateTaxCodeAccountingSide()
        Dim creditId As Long = Properties("Runtime_Credit_FinancialAccount_ID").ValueAsInt64
        Dim debitId As Long = Properties("Runtime_Debit_FinancialAccount_ID").ValueAsInt64
        Dim taxcodeData As SingleDocumentTaxcodeService.SingleDocumentTax = Me.taxcodeService.GetTaxcodeByFinancialAccounts(creditId, debitId)
        With Properties("Runtime_Tax_AccountingSide_ID")
            ' Only a nonzero side from the service is applied; otherwise the current side and
            ' read-only state are kept.
            If taxcodeData.AccountingSideId <> 0 Then
                .ReadOnly = False
                .ManagedValue = taxcodeData.AccountingSideId
            End If
        End With
    End Sub

    ''' <summary>
    ''' Updates Tax and AccountingSide properties using the finance service
    ''' </summary>
    Protected Overridable Sub UpdateTaxCodeByFinancialAccounts()
        Dim CreditId As Long = Properties("Runtime_Credit_FinancialAccount_ID").ValueAsInt64
        Dim DebitId As Long = Properties("Runtime_Debit_FinancialAccount_ID").ValueAsInt64

        Dim singleDocumentTaxcode As SingleDocumentTaxcodeService.SingleDocumentTax = Me.taxcodeService.GetTaxcodeByFinancialAccounts(CreditId, DebitId)

        Dim taxcode As BusinessProperty = Properties("Runtime_Taxcode_ID")
        Dim accountingSide As BusinessProperty = Properties("Runtime_Tax_AccountingSide_ID")
        ' When the account pair forbids tax, both tax fields are cleared and locked.
        If Not singleDocumentTaxcode.IsTaxAllowed Then
            taxcode.Value = Nothing
            taxcode.ReadOnly = True
            accountingSide.Value = Nothing
            accountingSide.ReadOnly = True
        Else
            ' A hidden document keeps a tax code that is already set; a visible one always takes
            ' the service's suggestion.
            If taxcode.IsEmpty OrElse Me.Visible Then
                taxcode.Value = singleDocumentTaxcode.TaxCodeId
                taxcode.ReadOnly = False
                accountingSide.Value = singleDocumentTaxcode.AccountingSideId
                accountingSide.ReadOnly = False
            End If
        End If
        ' Never unlocks a field locked above; it only adds the transitory lock.
        If Not taxcode.ReadOnly Then taxcode.ReadOnly = Me.IsTransitory
    End Sub

    ''' <summary>
    ''' Always updates both balances; each call reads the current amount, tax and currency itself.
    ''' </summary>
    Private Sub UpdateFinancialAccountBalances()
        UpdateFinancialAccountBalance(Properties("Runtime_Debit_Balance"))
        UpdateFinancialAccountBalance(Properties("Runtime_Credit_Balance"))
    End Sub

    Private Sub UpdateFinancialAccountBalance(bp As BusinessProperty)
        Dim txcurrencyId As Long = CType(Properties("Runtime_Currency_ID").Value, Long)
        Dim bccurrencyId As Long = GetCompanyCurrency()
        Dim txrate As Decimal = CType(Properties("Runtime_Input_CurrencyRate").Value, Decimal)
        ' txamount starts as the entered amount and is then adjusted for tax as it affects this
        ' account.
        Dim txamount As Decimal = CDec(Properties("Runtime_AmountDisplay").Value)

        Select Case bp.Name
            Case "Runtime_Debit_Balance"
                If Properties("Runtime_Debit_FinancialAccount_ID").IsEmpty Then
                    bp.ManagedValue = 0
                    Return
                End If

                ' Nothing is written while loading; the stored balance is still the one from
                ' before.
                If Me.m_UpdateBalances Then
                    Dim value As Decimal
                    Dim financialAccountId As Long = CType(Properties("Runtime_Debit_FinancialAccount_ID").Value, Long)
                    Dim bookCurrencyId As Long = Me.Portal.Cache.GetItemID(financialAccountId, "[{FinancialAccount_Currency_ID}]")
                    If Not Properties("Runtime_Taxcode_ID").IsEmpty Then
                        ' Mirrors the entry amounts from SetEntryProperties. On the debit account
                        ' an inclusive tax on the debit side is removed, and an exclusive tax on
                        ' the credit side is added. For example, amount 100 with exclusive tax 8
                        ' on the credit side gives 108, which is what the debit entry carries.
                        If TaxCalculator.IsInclusive(Me.TaxcodeId) AndAlso CLng(Properties("Runtime_Tax_AccountingSide_ID").Value) = Portal.GetItemIDbyGUID("b671e898-f6eb-43e4-ba29-dc21b21340d0") Then
                            txamount -= CDec(Properties("Runtime_AmountTax").Value)
                        ElseIf Not TaxCalculator.IsInclusive(Me.TaxcodeId) AndAlso CLng(Properties("Runtime_Tax_AccountingSide_ID").Value) = Portal.GetItemIDbyGUID("6224a7b7-44fb-4b6d-8608-f0e71165abe5") Then
                            txamount += CDec(Properties("Runtime_AmountTax").Value)
                        End If

                        ' When the debit account is the tax code's own tax account, the tax is
                        ' counted on it directly, added when the tax sits on the debit side and
                        ' subtracted otherwise.
                        If TaxCalculator.GetTaxAccountID(Me.TaxcodeId) = financialAccountId Then
                            If CLng(Properties("Runtime_Tax_AccountingSide_ID").Value) = Portal.GetItemIDbyGUID("b671e898-f6eb-43e4-ba29-dc21b21340d0") Then
                                txamount += CDec(Properties("Runtime_AmountTax").Value)
                            Else
                                txamount -= CDec(Properties("Runtime_AmountTax").Value)
                            End If
                        End If
                    End If

                    ' Three conversion cases: the account's own currency equals the document
                    ' currency (no conversion); the account is kept in company currency (document
                    ' rate); or any other currency (rates from the calculator for the company and
                    ' date).
                    If bookCurrencyId = txcurrencyId Then
                        value = txamount
                    ElseIf bookCurrencyId = bccurrencyId Then
                        value = CurrencyCalculatorFactory.Instance.ChangeUsingRate(txamount, txcurrencyId, bookCurrencyId, txrate)
                    Else
                        value = CurrencyCalculatorFactory.Instance.Change(txamount, txcurrencyId, bookCurrencyId, CompanyId, DocumentDate)
                    End If
                    ' The debit side negates the account sign and the credit side keeps it, so the
                    ' same amount moves the two balances in opposite directions.
                    Dim sign = GetFinancialAccountSign(CLng(Properties("Runtime_Debit_FinancialAccount_ID").Value)) * -1
                    bp.ManagedValue = m_OldDebitBalance + value * sign
                End If
            Case "Runtime_Credit_Balance"
                If Properties("Runtime_Credit_FinancialAccount_ID").IsEmpty Then
                    bp.ManagedValue = 0
                    Return
                End If

                If Me.m_UpdateBalances Then
                    Dim value As Decimal
                    Dim financialAccountId As Long = CType(Properties("Runtime_Credit_FinancialAccount_ID").Value, Long)
                    Dim bookCurrencyId As Long = Me.Portal.Cache.GetItemID(financialAccountId, "[{FinancialAccount_Currency_ID}]")
                    If Not Properties("Runtime_Taxcode_ID").IsEmpty Then
                        ' Same rules as the debit branch with the sides swapped. For example, an
                        ' inclusive amount of 100 with tax 16 on the credit side leaves 84 for the
                        ' credit account.
                        If TaxCalculator.IsInclusive(Me.TaxcodeId) AndAlso CLng(Properties("Runtime_Tax_AccountingSide_ID").Value) = Portal.GetItemIDbyGUID("6224a7b7-44fb-4b6d-8608-f0e71165abe5") Then
                            txamount -= CDec(Properties("Runtime_AmountTax").Value)
                        ElseIf Not TaxCalculator.IsInclusive(Me.TaxcodeId) AndAlso CLng(Properties("Runtime_Tax_AccountingSide_ID").Value) = Portal.GetItemIDbyGUID("b671e898-f6eb-43e4-ba29-dc21b21340d0") Then
                            txamount += CDec(Properties("Runtime_AmountTax").Value)
                        End If
                        If TaxCalculator.GetTaxAccountID(Me.TaxcodeId) = CLng(Properties("Runtime_Credit_FinancialAccount_ID").Value) Then
                            If CLng(Properties("Runtime_Tax_AccountingSide_ID").Value) = Portal.GetItemIDbyGUID("6224a7b7-44fb-4b6d-8608-f0e71165abe5") Then
                                txamount += CDec(Properties("Runtime_AmountTax").Value)
                            Else
                                txamount -= CDec(Properties("Runtime_AmountTax").Value)
                            End If
                        End If
                    End If

                    If bookCurrencyId = txcurrencyId Then
                        value = txamount
                    ElseIf bookCurrencyId = bccurrencyId Then
                        value = CurrencyCalculatorFactory.Instance.ChangeUsingRate(txamount, txcurrencyId, bookCurrencyId, txrate)
                    Else
                        value = CurrencyCalculatorFactory.Instance.Change(txamount, txcurrencyId, bookCurrencyId, CompanyId, DocumentDate)
                    End If
                    Dim sign = GetFinancialAccountSign(CLng(Properties("Runtime_Credit_FinancialAccount_ID").Value)) * 1
                    bp.ManagedValue = m_OldCreditBalance + value * sign
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Recomputes the tax from the entered amount: zero without a tax code, GetTaxGross for
    ''' inclusive codes and GetTaxNet for all others.
    ''' </summary>
    Private Sub UpdateAmountTax()
        Dim net As Decimal = CDec(Properties("Runtime_AmountDisplay").Value)

        If Properties("Runtime_Taxcode_ID").IsEmpty Then
            Properties("Runtime_AmountTax").Value = 0
            Return
        End If

        If TaxCalculator.IsInclusive(Me.TaxcodeId) Then
            Properties("Runtime_AmountTax").Value = TaxCalculator.GetTaxGross(Me.TaxcodeId, net)
        Else
            Properties("Runtime_AmountTax").Value = TaxCalculator.GetTaxNet(Me.TaxcodeId, net)
        End If
    End Sub


    Private Sub UpdateAmountTaxCC()
        ' Zero tax is set to zero directly without calling the currency calculator.
        If CDec(Properties("Runtime_AmountTax").Value) <> CDec(0) Then
            Properties("Runtime_AmountTaxCC").Value = CurrencyCalculatorFactory.Instance.ChangeUsingRate(CDec(Properties("Runtime_AmountTax").Value),
                                                                                                         CLng(Properties("Runtime_Currency_ID").Value),
                                                                                                         GetCompanyCurrency(),
                                                                                                         CDec(Properties("Runtime_Input_CurrencyRate").Value))
        Else
            Properties("Runtime_AmountTaxCC").Value = 0
        End If
    End Sub

#Region "Release document"
    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)

        ' On an existing document a changed transitory flag, or any interactive save of a
        ' reversing document, aborts the save by throwing.
        If Not Cancel AndAlso ID <> 0 Then
            If Properties("FinancialDocument_Transitory").HasChanged Then
                Throw New BW2CancelledException("DontEditDocument", Nothing)
            End If
            If Me.Visible AndAlso Me.IsTransitoryReversing Then
                Throw New BW2CancelledException("DontEditDocument", Nothing)
            End If
        End If

        If Not Cancel Then
            If Me.IsTransitory OrElse Me.IsTransitoryReversing Then
                ' Transitory and reversing documents must be dated inside a known accounting
                ' period and cannot be investments.
                Dim acc = m_CompanyAccountingPeriods.GetPeriodByDate(Me.DocumentDate)
                If acc Is Nothing Then
                    Throw New BW2CancelledException("Transitory financial documents cannot be created outside of a booking period", Nothing)
                End If
                If Properties("FinancialDocument_Investment").ValueAsBoolean Then
                    Throw New BW2CancelledException("Transitory financial documents cannot be an investment", Nothing)
                End If
            End If
        End If

        ' Applies to every document: an investment without a maintenance object raises a
        ' missing-data error tied to that field's control.
        If Properties("FinancialDocument_Investment").ValueAsBoolean Then
            Dim bp = Properties("FinancialDocument_MaintenanceObject_ID")
            If bp.IsEmpty Then
                Throw New BW2DataMissingException(bp, bp.FindControl(), Nothing)
            End If
        End If
    End Sub

    Protected Overrides Sub OnSaveInternal(dbs As DBScript, propertyResolver As Hashtable)
        If ID = 0 Then
            ' Copied documents skip this step, so no entries are created here for them.
            If Not CBool(Properties.Item("Runtime_IsGeneratedByCopyItem").Value) Then
                CreateEntry(dbs, True)
                CreateEntry(dbs, False)
            End If
            ' The mark labels the following check, so a failure can be recognised as
            ' "FinancialAccounts" in SetStatusReleased. The check fails if an entry uses an
            ' account with item security active that has no security setting linking it to the
            ' document's company.
            dbs.AddMark("FinancialAccounts")
            dbs.AddCheck(CheckType.Empty, "SELECT FinancialDocumentItem_FinancialAccount_ID FROM terpFinancialDocumentsItems INNER JOIN terpFinancialAccounts ON FinancialAccount_ID=FinancialDocumentItem_FinancialAccount_ID WHERE (FinancialDocumentItem_FinancialDocument_ID=" & ResolveID.GetResolverString(dbs, GUID) & ") AND (FinancialAccount_ItemSecurityActive=1 AND NOT EXISTS (SELECT * FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_BOID = " & CStr(Portal.GetItemIDbyGUID("cb143c50-ef3d-4b04-aafa-86d00e311519")) & " AND ItemSecuritySetting_Item_ID=FinancialAccount_ID AND ItemSecuritySetting_Related_Item_ID=" & CStr(CLng(Properties("FinancialDocument_Company_ID").Value)) & "))")
        Else
            ' Entries change only while the document is In Process; in other states the entries
            ' stay as saved.
            If CLng(Properties("FinancialDocument_Status_Dimension_ID").Value) = FinancialDocumentStatus.ID.InProcess Then
                If m_t Is Nothing Then
                    Dim nTypeId As Long = Portal.GetItemIDbyGUID("b671e898-f6eb-43e4-ba29-dc21b21340d0")
                    Dim nTypeDebit As Long = Portal.GetItemIDbyGUID("6224a7b7-44fb-4b6d-8608-f0e71165abe5")
                    Dim orderBy As String = ""
                    ' Same ordering as in OnCreate, so row 0 is the debit entry that
                    ' UpdateEntry(True) expects.
                    If (nTypeDebit < nTypeId) Then orderBy = " DESC"
                    m_t = GetTable("SELECT * FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_FinancialDocument_ID=" & CStr(ID) & " AND FinancialDocumentItem_BOID=" & CStr(Nortavex.Business.Constants.Finance.Objects.AccountingEntry.Id) & " ORDER BY FinancialDocumentItem_AccountingSide_Dimension_ID" & orderBy)
                End If

                UpdateEntry(dbs, True, CLng(m_t.GetValue(0, "FinancialDocumentItem_ID")))
                UpdateEntry(dbs, False, CLng(m_t.GetValue(1, "FinancialDocumentItem_ID")))
            End If
        End If
        ' Runs after the entries have been added to the script.
        MyBase.OnSaveInternal(dbs, propertyResolver)
    End Sub

    Protected Overrides Sub OnPostServerEvent(se As BusinessItem.PostServerEventStructure, ByRef cancel As Boolean)
        MyBase.OnPostServerEvent(se, cancel)

        If se.EventType = ServerEventEnum.CreateEvent OrElse se.EventType = ServerEventEnum.UpdateEvent Then
            ' Adds maintenance object and status to create and update events as text; 0 stands for
            ' an empty value.
            se.DataDictionary("FinancialDocument_MaintenanceObject_ID") = Me.Properties("FinancialDocument_MaintenanceObject_ID").ValueAsInt64.ToString
            se.DataDictionary("FinancialDocument_Status_Dimension_ID") = Me.Properties("FinancialDocument_Status_Dimension_ID").ValueAsInt64.ToString
        End If

    End Sub

    Public Shared Sub OnPostServerDeleteEvent(se As BusinessItem.PostServerEventStructure)
        Dim sFields As String = String.Format("SELECT {0}", "FinancialDocument_MaintenanceObject_ID, FinancialDocument_Status_Dimension_ID")
        ' Reads the values before the base delete handling runs, so they can still be read; if no
        ' row is found the event data is left without them.
        Dim sSql As String = String.Format(String.Concat(sFields, " FROM terpFinancialDocuments WHERE FinancialDocument_ID = {0}"), se.Item_ID)
        Dim t = se.Dbs.Portal.GetTableNoCacheUpdate(sSql)
        If t.RowCount > 0 Then
            se.DataDictionary("FinancialDocument_MaintenanceObject_ID") = t.GetValueAsInt64(0, "FinancialDocument_MaintenanceObject_ID").ToString
            se.DataDictionary("FinancialDocument_Status_Dimension_ID") = t.GetValueAsInt64(0, "FinancialDocument_Status_Dimension_ID").ToString
        End If
        ReflectionInfo.InvokeBaseClass()
    End Sub

    Private Sub UpdateEntry(dbs As DBScript, IsDebitAccount As Boolean, EntryID As Long)
        Dim fe As AccountingEntry = CType(OpenItem(EntryID), AccountingEntry)
        SetEntryProperties(fe, IsDebitAccount)
        ' Rates are recalculated only when the document date changed; otherwise the entry keeps
        ' its stored rates.
        If Properties("FinancialDocument_Date").HasChanged Then fe.UpdateCurrencyRates()
        fe.SaveAndCloseToDBScript(dbs)
    End Sub

    Private Function CreateEntry(dbs As DBScript, IsDebitAccount As Boolean) As Object
        Dim fe As BusinessItem = CreateItem(Nortavex.Business.Constants.Finance.Objects.AccountingEntry.Guid)
        SetEntryProperties(fe, IsDebitAccount)
        ' The document may not have a database ID yet, so the link is a ResolveID placeholder that
        ' the script replaces when it runs.
        fe.Properties("FinancialDocumentItem_FinancialDocument_ID").Value = New ResolveID(UniqueId)
        fe.SaveAndCloseToDBScript(dbs)
        Return New ResolveID(fe.UniqueId)
    End Function

    Private Sub SetEntryProperties(bi As BusinessItem, IsDebitAccount As Boolean, Optional RelatedID As Object = Nothing)
        bi.Properties("FinancialDocumentItem_Text").Value = Properties("FinancialDocument_Text").Value
        bi.Properties("FinancialDocumentItem_Priority_Dimension_ID").Value = Properties("FinancialDocument_Priority_Dimension_ID").Value
        bi.Properties("FinancialDocumentItem_Flag_Dimension_ID").Value = Properties("FinancialDocument_Flag_Dimension_ID").Value
        bi.Properties("FinancialDocumentItem_Remarks").Value = Properties("FinancialDocument_Remarks").Value

        ' Copies currency and rate to each entry, so both entries always share them.
        For i As Integer = 0 To props.GetUpperBound(0)
            bi.Properties("FinancialDocumentItem_" & props(i)).Value = Properties("Runtime_" & props(i)).Value
        Next

        If IsDebitAccount Then
            Dim DebitSide As Long = Portal.GetItemIDbyGUID("b671e898-f6eb-43e4-ba29-dc21b21340d0")
            bi.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = DebitSide
            bi.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = Properties("Runtime_Debit_FinancialAccount_ID").Value
            bi.Properties("FinancialDocumentItem_CostUnit_ID").Value = Properties("Runtime_Debit_CostUnit_ID").Value
            bi.Properties("FinancialDocumentItem_BusinessUnit_Dimension_ID").Value = Properties("Runtime_Debit_BusinessUnit_Dimension_ID").Value
            bi.Properties("FinancialDocumentItem_ProfitCenter_Dimension_ID").Value = Properties("Runtime_Debit_ProfitCenter_Dimension_ID").Value
            bi.Properties("FinancialDocumentItem_Project_ID").Value = Properties("Runtime_Debit_Project_ID").Value
            bi.Properties("FinancialDocumentItem_Personnel_ID").Value = Properties("Runtime_Debit_Personnel_ID").Value

            ' Only the entry on the tax side gets the tax code and the plain amount. The other
            ' entry gets the amount plus tax when the code is exclusive, for example 100 with tax
            ' 8 gives 108, and the plain amount when the code is inclusive or there is no code.
            If CLng(Properties("Runtime_Tax_AccountingSide_ID").Value) = DebitSide Then
                bi.Properties("FinancialDocumentItem_Taxcode_ID").Value = Properties("Runtime_Taxcode_ID").Value
                bi.Properties("FinancialDocumentItem_AmountDisplay").Value = Properties("Runtime_AmountDisplay").Value
            Else
                bi.Properties("FinancialDocumentItem_Taxcode_ID").Value = Nothing
                If Properties("Runtime_Taxcode_ID").IsEmpty OrElse TaxCalculator.IsInclusive(Me.TaxcodeId) Then
                    bi.Properties("FinancialDocumentItem_AmountDisplay").Value = Properties("Runtime_AmountDisplay").Value
                Else
                    bi.Properties("FinancialDocumentItem_AmountDisplay").Value = CDec(Properties("Runtime_AmountDisplay").Value) + CDec(Properties("Runtime_AmountTax").Value)
                End If
            End If
        Else
            Dim CreditSide As Long = Portal.GetItemIDbyGUID("6224a7b7-44fb-4b6d-8608-f0e71165abe5")
            bi.Properties("FinancialDocumentItem_AccountingSide_Dimension_ID").Value = CreditSide
            bi.Properties("FinancialDocumentItem_FinancialAccount_ID").Value = Properties("Runtime_Credit_FinancialAccount_ID").Value
            bi.Properties("FinancialDocumentItem_CostUnit_ID").Value = Properties("Runtime_Credit_CostUnit_ID").Value
            bi.Properties("FinancialDocumentItem_BusinessUnit_Dimension_ID").Value = Properties("Runtime_Credit_BusinessUnit_Dimension_ID").Value
            bi.Properties("FinancialDocumentItem_ProfitCenter_Dimension_ID").Value = Properties("Runtime_Credit_ProfitCenter_Dimension_ID").Value
            bi.Properties("FinancialDocumentItem_Project_ID").Value = Properties("Runtime_Credit_Project_ID").Value
            bi.Properties("FinancialDocumentItem_Personnel_ID").Value = Properties("Runtime_Credit_Personnel_ID").Value

            If CLng(Properties("Runtime_Tax_AccountingSide_ID").Value) = CreditSide Then
                bi.Properties("FinancialDocumentItem_Taxcode_ID").Value = Properties("Runtime_Taxcode_ID").Value
                bi.Properties("FinancialDocumentItem_AmountDisplay").Value = Properties("Runtime_AmountDisplay").Value
            Else
                bi.Properties("FinancialDocumentItem_Taxcode_ID").Value = Nothing
                If Properties("Runtime_Taxcode_ID").IsEmpty OrElse TaxCalculator.IsInclusive(Me.TaxcodeId) Then
                    bi.Properties("FinancialDocumentItem_AmountDisplay").Value = Properties("Runtime_AmountDisplay").Value
                Else
                    bi.Properties("FinancialDocumentItem_AmountDisplay").Value = CDec(Properties("Runtime_AmountDisplay").Value) + CDec(Properties("Runtime_AmountTax").Value)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing without a table or rows; otherwise reads currency and rate from row 1, the
    ''' credit entry.
    ''' </summary>
    Private Sub GetEntryProperties(t As Table)
        If t Is Nothing Then Return
        If t.RowCount < 1 Then Return
        For i As Integer = 0 To props.GetUpperBound(0)
            Properties("Runtime_" & props(i)).ManagedValue = t.GetValue(1, "FinancialDocumentItem_" & props(i))
        Next
    End Sub

    <CallableAction>
    Public Overrides Sub SetStatusReleased()
        ' Stays False unless one of the release paths below completes.
        m_CouldSave = False

        Dim SourceID As Long = CType(Properties("FinancialDocument_Source_FinancialDocument_ID").Value, Long)
        Dim t As Table
        ' A document without a source is released in place: saved silently, given rounding entries
        ' in a transaction, marked Released and then closed.
        If SourceID = 0 Then
            Try
                Silent = True
                If Save() Then
                    Using dbs = Portal.CreateTransactionalDBScript
                        If CreateRoundingEntries(GetCompanyCurrency(), dbs, ID, "", 0, 0, 0, 0, Nothing) Then
                            dbs.Execute()
                            Properties("FinancialDocument_Status_Dimension_ID").ManagedValue = FinancialDocumentStatus.ID.Released
                            SaveAndClose()
                            m_CouldSave = True
                        End If
                    End Using
                End If

                Return
            Catch ex As PelriVexException When TypeOf ex.Mark Is String

                ' Marks set by script checks are shown as messages: "FinancialAccounts" comes from
                ' the check added in OnSaveInternal. Any other mark is shown only if a translation
                ' exists for it.
                If String.CompareOrdinal(CStr(ex.Mark), "FinancialAccounts") = 0 Then
                    Me.MsgBox("ErrorFinancialAccount", "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
                ElseIf String.CompareOrdinal(CStr(ex.Mark), "DocumentDate") = 0 Then
                    Me.MsgBox("ErrorDocumentDate", "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
                ElseIf Portal.Translation.ContainsTranslation(CStr(ex.Mark), Nothing) Then
                    Me.MsgBox(CStr(ex.Mark), "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
                End If
                Return

            Catch ex As OblaTec.BW2Browser.BusinessObjects.BW2DataException
                OnDataException(ex, False)
                Return
            Finally
                Silent = False
            End Try
        End If
        ' With a source document, this document's data replaces the source: the source's old
        ' entries are removed, its header is overwritten, this document's entries are moved to it,
        ' and this document is deleted.
        Try
            Dim sourceDocument As BusinessItem
            Dim inSaving As Boolean = False
            Try
                Silent = True
                inSaving = Save()
            Finally
                Silent = False
            End Try
            If Not inSaving Then Return
            Using dbs = Portal.CreateTransactionalDBScript
                Dim FieldsForTransitory As String() = {"FinancialDocument_Priority_Dimension_ID", "FinancialDocument_Flag_Dimension_ID", "FinancialDocument_Company_ID", "FinancialDocument_CompanySite_ID",
                             "FinancialDocument_Date", "FinancialDocument_Text", "FinancialDocument_Personnel_ID", "FinancialDocument_Remarks",
                             "FinancialDocument_DateEnd", "FinancialDocument_AccountingPeriod_Status_Dimension_ID", "FinancialDocument_Provisional",
                             "FinancialDocument_Investment", "FinancialDocument_Transitory", "FinancialDocument_TransitoryReversing_FinancialDocument_ID", "FinancialDocument_MaintenanceObject_ID"}


                Dim FinancialEntries As String = "SELECT FinancialDocumentItem_ID FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_FinancialDocument_ID=" & CStr(SourceID)
                t = GetTable(FinancialEntries)
                For i As Integer = 0 To t.RowCount - 1
                    Dim ItemID As Long = CLng(t.GetValue(i, "FinancialDocumentItem_ID"))
                    ' Entries are unlocked before they are deleted within the same transaction.
                    dbs.AddUnlockItem(ItemID, Portal.GetItemBOID(ItemID))
                Next
                dbs.AddDeleteItemsUnchecked(FinancialEntries, Nortavex.Business.Constants.Finance.Objects.AccountingEntry.Id)
                dbs.AddDeleteItemsUnchecked(FinancialEntries, Nortavex.Business.Constants.Finance.Objects.AccountingEntryVat.Id)
                dbs.AddDeleteItemsUnchecked(FinancialEntries, Nortavex.Business.Constants.Finance.Objects.AccountingEntryRoundingCorrection.Id)
                dbs.AddDeleteItemsUnchecked(FinancialEntries, Nortavex.Business.Constants.Finance.Objects.AccountingEntryVatNotReclaimable.Id)


                ' Rounding entries are built for this document before its entries move to the
                ' source, so they move with them.
                If Not CreateRoundingEntries(GetCompanyCurrency(), dbs, ID, "", 0, 0, 0, 0, Nothing) Then Return

                Try
                    ' A source locked by another user stops the release with a message; the script
                    ' is not executed.
                    sourceDocument = OpenItem(SourceID)
                Catch sec As BW2SecurityException
                    Me.MsgBox("ItemIsLocked", "BW2ItemLocked", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                    Return
                End Try

                For i As Integer = 0 To FieldsForTransitory.GetUpperBound(0)
                    sourceDocument.Properties(FieldsForTransitory(i)).ManagedValue = Properties(FieldsForTransitory(i)).Value
                Next
                ' A new ReleasedGuid is set on every release of the source.
                sourceDocument.Properties("FinancialDocument_ReleasedGuid").ManagedValue = System.Guid.NewGuid.ToString()
                sourceDocument.SaveAndCloseToDBScript(dbs)
                ' Moves every item of this document to the source by changing the foreign key;
                ' this must run in the same script before Delete removes this document.
                dbs.AddSQL("UPDATE terpFinancialDocumentsItems SET FinancialDocumentItem_FinancialDocument_ID=" & CStr(SourceID) & " WHERE FinancialDocumentItem_FinancialDocument_ID=" & CStr(ID))
                dbs.Execute()
                Delete()
                m_CouldSave = True
            End Using
        Catch ex As PelriVexException When TypeOf ex.Mark Is String
            Select Case CStr(ex.Mark)
                Case "FinancialAccounts"
                    Me.MsgBox("ErrorFinancialAccount", "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
                Case "DocumentDate"
                    Me.MsgBox("ErrorDocumentDate", "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly, Nothing, "")
            End Select
            ' After a failed release, this document's entries are unlocked in a separate
            ' transaction so they are not left locked.
            Using dbs = Portal.CreateTransactionalDBScript
                Dim FinancialEntries As String = "SELECT FinancialDocumentItem_ID FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_FinancialDocument_ID=" & CStr(ID)
                t = GetTable(FinancialEntries)
                For i As Integer = 0 To t.RowCount - 1
                    Dim ItemID As Long = CLng(t.GetValue(i, "FinancialDocumentItem_ID"))
                    dbs.AddUnlockItem(ItemID, Portal.GetItemBOID(ItemID))
                Next
                dbs.Execute()
            End Using

        Catch ex As OblaTec.BW2Browser.BusinessObjects.BW2DataException
            OnDataException(ex, False)
            Using dbs = Portal.CreateTransactionalDBScript
                Dim FinancialEntries As String = "SELECT FinancialDocumentItem_ID FROM terpFinancialDocumentsItems WHERE FinancialDocumentItem_FinancialDocument_ID=" & CStr(ID)
                t = GetTable(FinancialEntries)
                For i As Integer = 0 To t.RowCount - 1
                    Dim ItemID As Long = CLng(t.GetValue(i, "FinancialDocumentItem_ID"))
                    dbs.AddUnlockItem(ItemID, Portal.GetItemBOID(ItemID))
                Next
                dbs.Execute()
            End Using
        Catch ex As Exception
            Me.MsgBox(ex.Message, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
        End Try
    End Sub

    ''' <summary>
    ''' Checks if a document can be deleted
    ''' </summary>
    Public Shared Sub OnDeleteItem(ItemID As Long, BOI As BusinessObjectInfo, DeleteInfo As DeleteInfo)
        ' A document that a reversing document points to cannot be deleted, unless the delete is
        ' unchecked.
        If Not DeleteInfo.IsDeletingUnchecked AndAlso GetTransitoryReversingFinancialDocumentId(ItemID) <> 0 Then
            Throw New BW2CancelledException("DeleteFailedOnExistingTransitoryReversingDocument", Nothing)
        End If

        ReflectionInfo.InvokeBaseClass()
    End Sub

    ''' <summary>
    ''' Creates a single financial document
    ''' </summary>
    ''' <param name="isCredit">If True, the account is set on the credit side, otherwise on the debit side</param>
    Public Shared Function CreateSingleDocument(CompanyId As Long, companySiteId As Long, TransactionDate As Date, Amount As Decimal, CurrencyID As Long, TextReference As String, isCredit As Boolean, financialAccountId As Long, CurrencyRate As Decimal) As BusinessItem
        ' Only one account side is filled, so the caller must supply the other account before
        ' saving.
        Dim SingleDocument As BusinessItem = BW2Browser.Portal.CurrentInstance.CreateItem("b7d22a49-9eea-4704-ab6a-176d9a4a5865")
        SingleDocument.Properties("FinancialDocument_Company_ID").ManagedValue = CompanyId
        SingleDocument.Properties("FinancialDocument_CompanySite_ID").ManagedValue = companySiteId
        SingleDocument.Properties("FinancialDocument_Date").ManagedValue = TransactionDate
        If isCredit Then
            SingleDocument.Properties("Runtime_Credit_FinancialAccount_ID").ManagedValue = financialAccountId
        Else
            SingleDocument.Properties("Runtime_Debit_FinancialAccount_ID").ManagedValue = financialAccountId
        End If

        SingleDocument.Properties("Runtime_Currency_ID").ManagedValue = CurrencyID
        SingleDocument.Properties("Runtime_Input_CurrencyRate").ManagedValue = CurrencyRate
        SingleDocument.Properties("Runtime_AmountDisplay").ManagedValue = Amount
        SingleDocument.Properties("FinancialDocument_Text").ManagedValue = TextReference
        Return SingleDocument
    End Function

    ''' <summary>
    ''' Creates a reversing document for the current transitory one
    ''' The current transitory document can not be edited until the reversing document exists
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub CreateTransitoryReversingFinancialDocument()
        ' The reversing document is dated at the start of the period after this document's date;
        ' without such a period the UI shows a message and background callers get an exception.
        Dim reversingPeriod As AccountingPeriod = m_CompanyAccountingPeriods.GetNexPeriodByDate(Me.DocumentDate)
        If reversingPeriod Is Nothing Then
            If Application.OnWinFormsUIThread Then
                Me.MsgBox("NoNextAccountPeriodForTransitoryReversingDocument", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                Return
            Else
                Throw New BW2CancelledException("NoNextAccountPeriodForTransitoryReversingDocument", Nothing)
            End If
        End If

        If Not Me.IsTransitory Then
            Throw New InvalidOperationException("Reversing documents can be created only for transitory financial documents")
        End If

        ' At most one reversing document may exist per transitory document; the lookup also throws
        ' if it finds more than one.
        If GetTransitoryReversingFinancialDocumentId(Me.ID) <> 0 Then
            If Application.OnWinFormsUIThread Then
                Me.MsgBox("TransitoryReversingDocumentAlreadyExists", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
                Return
            Else
                Throw New BW2CancelledException("TransitoryReversingDocumentAlreadyExist", Nothing)
            End If
        End If

        Dim reversingDocument As SingleDocument = CType(Portal.CreateItem(Me.BusinessObject.GUID), SingleDocument)

        reversingDocument.Properties("FinancialDocument_Company_ID").ManagedValue = Me.CompanyId
        reversingDocument.Properties("FinancialDocument_CompanySite_ID").ManagedValue = Me.Properties("FinancialDocument_CompanySite_ID").Value
        reversingDocument.Properties("FinancialDocument_Date").ManagedValue = reversingPeriod.DateStart
        ' Debit and credit accounts are swapped and no tax code is set, so the same amount posts
        ' the opposite entry in the next period.
        reversingDocument.Properties("Runtime_Credit_FinancialAccount_ID").ManagedValue = Me.Properties("Runtime_Debit_FinancialAccount_ID").Value
        reversingDocument.Properties("Runtime_Debit_FinancialAccount_ID").ManagedValue = Me.Properties("Runtime_Credit_FinancialAccount_ID").Value
        reversingDocument.Properties("Runtime_Taxcode_ID").ManagedValue = Nothing

        reversingDocument.Properties("Runtime_Currency_ID").ManagedValue = Me.Properties("Runtime_Currency_ID").Value
        reversingDocument.Properties("Runtime_AmountDisplay").ManagedValue = Me.Properties("Runtime_AmountDisplay").Value
        reversingDocument.Properties("FinancialDocument_Text").ManagedValue = Me.Properties("FinancialDocument_Text").Value

        reversingDocument.Properties("FinancialDocument_Transitory").ManagedValue = TransitoryType.Reversing
        ' This link is what GetTransitoryReversingFinancialDocumentId, OnDeleteItem and
        ' SetStatusInProcess search for.
        reversingDocument.Properties("FinancialDocument_TransitoryReversing_FinancialDocument_ID").ManagedValue = Me.ID

        reversingDocument.SaveReleased()
        Using dbs = Portal.CreateDBScript()
            dbs.AddBeginTransaction()
            dbs.AddCommitAllTransactionsOnExecute()
            ' Posts an update event for the source document in its own committed transaction,
            ' after the reversing document has been saved.
            Portal.PostServerEvent(dbs, ServerEventEnum.UpdateEvent, Me.ID, Me.BusinessObject.ID, Long.MaxValue, Long.MaxValue, "", String.Empty)
            dbs.Execute()
        End Using


    End Sub


    ''' <summary>
    ''' Our transitory document is being edited
    ''' We should delete the existing transitory reversing financial document
    ''' </summary>
    Private Sub DeleteTransitoryReversingFinancialDocumentIfExists()
        Dim reversingId As Long = GetTransitoryReversingFinancialDocumentId(Me.ID)
        ' Does nothing when no reversing document exists.
        If reversingId <> 0 Then
            Dim reversing = Me.Portal.OpenItem(reversingId)
            reversing.Delete()
        End If
    End Sub


    Private Shared Function GetTransitoryReversingFinancialDocumentId(itemId As Long) As Long
        ' ID 0 (unsaved) never has a reversing document, so no query is run.
        If itemId = 0 Then Return 0
        Dim t As Table = BW2Browser.Portal.CurrentInstance.GetTable("SELECT FinancialDocument_ID, FinancialDocument_Transitory FROM terpFinancialDocuments WHERE FinancialDocument_TransitoryReversing_FinancialDocument_ID = " & CStr(itemId))
        If t.RowCount = 0 Then Return 0
        ' More than one match, or a match whose type is not Reversing, throws instead of picking
        ' one.
        If t.RowCount > 1 Then
            Throw New InvalidOperationException($"Found multiple transitory reversing documents for {itemId}")
        End If

        Dim docType As Integer = CType(t.GetValue(0, "FinancialDocument_Transitory"), Integer)
        If docType <> TransitoryType.Reversing Then
            Throw New InvalidOperationException($"Found a transitory reversing documents for {itemId} with a wrong transitory type field. Expecting {CInt(TransitoryType.Reversing)}, actual {docType}")
        End If
        Return CType(t.GetValue(0, "FinancialDocument_ID"), Long)
    End Function


    ''' <summary>
    ''' We are getting the transitory financial document to the In Process status
    ''' Let's delete an existing transitory reversing document
    ''' </summary>
    Public Overrides Sub SetStatusInProcess()
        ' Reopening a transitory document deletes its reversing document first; a reversing
        ' document cannot be reopened at all.
        If Me.IsTransitory Then
            Me.DeleteTransitoryReversingFinancialDocumentIfExists()
        ElseIf Me.IsTransitoryReversing Then
            Throw New InvalidOperationException("Transitory reversing financial document cannot be edited")
        End If
        MyBase.SetStatusInProcess()
    End Sub

#End Region
End Class
End Namespace
