' Maintains a financial account record and its per-company security links. Saved accounts keep
' their currency fixed. The account type locks once non-deleted financial document items post to
' it. Deactivation is refused while sales, purchase or financial document items still reference
' the account. Shared action handlers add or remove rows in terpItemsSecuritySettings for many
' selected accounts at once, and turn FinancialAccount_ItemSecurityActive on or off to match.
' GetNumbersOfDependencies returns a five-slot count array (bank accounts, product variant prizes,
' sales, purchase and financial document items). The dependency grid, the deactivation check and
' the company-removal guard all read that array by index.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Common.Payments
Imports Nortavex.Framework
Imports Nortavex.Framework.Dimensions

Namespace Financials
''' <summary>
''' Each override below calls the FinancialsBase implementation first, except OnControlEvent, which
''' calls it after its own handling.
''' </summary>
Public Class FinancialAccount
    Inherits FinancialsBase

    ''' <summary>
    ''' The currency can be edited only while the account is unsaved (ID 0). After the first save it
    ''' stays read-only.
    ''' </summary>
    Protected Overrides Sub OnCreate()
        MyBase.OnCreate()
        If Me.ID = 0 Then
            Me.Properties("FinancialAccount_Currency_ID").ReadOnly = False
        Else
            Me.Properties("FinancialAccount_Currency_ID").ReadOnly = True
        End If
    End Sub

    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        ' Locks the type as soon as a posted entry exists, so the lock shown here agrees with the
        ' refusal in OnPropertyValidate.
        Me.Properties("FinancialAccount_Type_Dimension_ID").ReadOnly = HasAccountingEntries()
        ' The tax-posting control is shown only when the current type equals one of two dimension
        ' items resolved by GUID. Every other type hides it. This is evaluated on each layout, not
        ' when the value changes.
        Me.Properties("FinancialAccount_TaxPosting").FindControl().Visible = CLng(Me.Properties("FinancialAccount_Type_Dimension_ID").Value) = Portal.GetItemIDbyGUID("86cfc1da-2ce6-4512-8508-9e383facc0bb") OrElse
                                                                           CLng(Me.Properties("FinancialAccount_Type_Dimension_ID").Value) = Portal.GetItemIDbyGUID("644f8237-8ebe-4f78-84ff-9b14eec58a30")
    End Sub

    Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
        MyBase.OnBeforeSave(Cancel)
        Try
            ' A new account may not be saved with item security already switched on. The add
            ' action turns it on only for accounts that already have an ID.
            Dim active = CBool(Properties("FinancialAccount_ItemSecurityActive").Value)
            If Me.ID = 0 AndAlso active Then
                Throw New Exception("CompanySecurity.Account.ShouldBeInactiveForNew")
            End If
            ' The base class supplies this validation. When it returns Nothing, no
            ' company-security check runs.
            Dim companyValidation = GetCompanySecurityValidation()
            If companyValidation IsNot Nothing Then
                companyValidation.Assert()
            End If
        Catch ex As Exception
            ' Any failure, including the assertion above, is rethrown as BW2CancelledException,
            ' which cancels the save. Only the message survives; the original exception type is
            ' dropped.
            Throw New BW2CancelledException(ex.Message, Nothing)
        End Try
    End Sub

    Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
        Select Case sender.Name
            Case "TGDependencies"
                Select Case e.Name
                    Case "RefreshingData"
                        ' Five integer count columns are added to the refreshed table. The Exists
                        ' checks keep repeated refreshes from adding duplicates.
                        With CType(e, OblaTec.BW2Browser.Controls.TreeGrid.RefreshingData).Table
                            If Not .Columns.Exists("NumberOfBankAccounts") Then
                                .Columns.Add("NumberOfBankAccounts", BW2Global.DataTypeEnum.tInteger)
                            End If
                            If Not .Columns.Exists("NumberOfProductsVariantsPrizes") Then
                                .Columns.Add("NumberOfProductsVariantsPrizes", BW2Global.DataTypeEnum.tInteger)
                            End If
                            If Not .Columns.Exists("NumberOfSalesDocumentsItems") Then
                                .Columns.Add("NumberOfSalesDocumentsItems", BW2Global.DataTypeEnum.tInteger)
                            End If
                            If Not .Columns.Exists("NumberOfPurchaseDocumentsItems") Then
                                .Columns.Add("NumberOfPurchaseDocumentsItems", BW2Global.DataTypeEnum.tInteger)
                            End If
                            If Not .Columns.Exists("NumberOfFinancialDocumentsItems") Then
                                .Columns.Add("NumberOfFinancialDocumentsItems", BW2Global.DataTypeEnum.tInteger)
                            End If
                            ' Walks the rows backwards because DeleteRow shifts later rows down.
                            ' Going downwards keeps the indexes that are still unvisited valid.
                            For i = .RowCount - 1 To 0 Step -1
                                Dim CompanyID As Long = .GetValue(i, "Company_ID")
                                ' Counts for this row's company. For example, arr = {0,2,0,0,0}
                                ' keeps the row and fills NumberOfProductsVariantsPrizes with 2.
                                ' The product count query does not filter by company, so a
                                ' non-zero value there keeps every row.
                                Dim arr() As Integer = GetNumbersOfDependencies(CompanyID, "=")
                                Dim HasDependencies As Boolean = False
                                For l As Integer = 0 To arr.GetUpperBound(0)
                                    If arr(l) > 0 Then
                                        HasDependencies = True
                                        Exit For
                                    End If
                                Next
                                If HasDependencies Then
                                    .SetValue(i, "NumberOfBankAccounts", arr(0))
                                    .SetValue(i, "NumberOfProductsVariantsPrizes", arr(1))
                                    .SetValue(i, "NumberOfSalesDocumentsItems", arr(2))
                                    .SetValue(i, "NumberOfPurchaseDocumentsItems", arr(3))
                                    .SetValue(i, "NumberOfFinancialDocumentsItems", arr(4))
                                Else
                                    ' Rows whose five counts are all zero are removed, so the grid
                                    ' lists only companies that still have dependencies.
                                    .DeleteRow(i)
                                End If
                            Next
                        End With
                End Select
            Case "TGCompaniesRelations"
                Select Case e.Name
                    ' Before the companies grid deletes relation rows, the company IDs of every
                    ' selected row are collected for the dependency check.
                    Case "MenuItem.DeleteItem"
                        Dim SelectedCompanyIDs As New List(Of Long)
                        With CType(sender, TreeGrid).InnerTable
                            For rowIndex = 0 To .RowCount - 1
                                If .Rows.Selected(rowIndex) Then
                                    SelectedCompanyIDs.Add(.GetValue(rowIndex, "ItemSecuritySetting_Related_Item_ID"))
                                End If
                            Next
                        End With

                        Try
                            ' If any selected company still has dependencies, its message is shown
                            ' and Handled is set, which stops the deletion. The When filter
                            ' catches only exceptions tagged by AssertExistingDependencies; any
                            ' other exception propagates.
                            AssertExistingDependencies(SelectedCompanyIDs)
                        Catch ex As ApplicationException When ex.Data.Contains("companyId")
                            MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly)
                            e.Handled = True
                        End Try
                End Select
        End Select

        ' The base handler still runs for every event, including the one just marked Handled.
        MyBase.OnControlEvent(sender, e)
    End Sub

    ''' <summary>
    ''' Does nothing unless item security is active on this account. It stops at the first company
    ''' with dependencies and throws an ApplicationException carrying that company's ID in
    ''' Data("companyId"), which both callers filter on. An empty sequence returns quietly.
    ''' </summary>
    Protected Sub AssertExistingDependencies(ByVal companyIds As IEnumerable(Of Long))
        If CBool(Properties("FinancialAccount_ItemSecurityActive").Value) Then
            For Each companyId In companyIds
                If HasSecurityDependencies(companyId) Then
                    Dim message = Portal.Cache.GetItemTextMedium(companyId) & ": " & GetCaptionByKey("NoDeleteOfCompaniesWithRelations")
                    Dim dependencyException As New ApplicationException(message)
                    dependencyException.Data.Add("companyId", companyId)
                    Throw dependencyException
                End If
            Next
        End If
    End Sub

    Protected Overrides Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
        MyBase.OnPropertyValidate(sender, NewValue, cancel)
        Select Case sender.Name
            Case "FinancialAccount_Active"
                ' Only deactivation of a saved account is checked. Activating the account, or
                ' deactivating a new one, passes.
                If Me.ID <> 0 AndAlso Not CBool(NewValue) Then
                    ' With CompanyID 0 and "<>", the counts cover every company whose ID is not 0.
                    Dim arr() As Integer = GetNumbersOfDependencies(0, "<>")
                    ' Starts at index 2, so bank-account and product counts (slots 0 and 1) never
                    ' block deactivation. Only sales, purchase and financial document item counts
                    ' do.
                    For i As Integer = 2 To arr.GetUpperBound(0)
                        If arr(i) <> 0 Then
                            MsgBox("AccountEntriesExisting", "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly)
                            cancel = True
                            Return
                        End If
                    Next
                End If
            Case "FinancialAccount_Type_Dimension_ID"
                ' A type change is refused while posted entries exist. Setting cancel keeps the
                ' old value.
                If HasAccountingEntries() Then
                    MsgBox("AccountHasAccountingEntries", "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly)
                    cancel = True
                    Return
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Shared, so it runs without an open item while the action menu is built. All of its work
    ''' depends on a "propertychange" menu being present.
    ''' </summary>
    Public Shared Sub OnAddActionsMenu(ByVal sharedactions As SharedActions, ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)
        If sharedactions.MenuItem.KeyExists("propertychange") Then
            Dim MenuItem As OblaTec.BW2Browser.Tools.MenuItem = sharedactions.MenuItem("propertychange")
            ' These properties are offered for bulk property change in this order. The two entries
            ' with no arguments sit between the named groups.
            Dim PropertiesToSuggest() As PropertyChangeActionInfo = {
                New PropertyChangeActionInfo("FinancialAccount_Active", PropertyChangeActionInfo.ExpansionMode.None),
                New PropertyChangeActionInfo(),
                New PropertyChangeActionInfo("FinancialAccount_Type_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.None),
                New PropertyChangeActionInfo("FinancialAccount_Special_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.None),
                New PropertyChangeActionInfo("FinancialAccount_Currency_ID", PropertyChangeActionInfo.ExpansionMode.None),
                New PropertyChangeActionInfo("FinancialAccount_Default_Taxcode_ID", PropertyChangeActionInfo.ExpansionMode.None),
                New PropertyChangeActionInfo(),
                New PropertyChangeActionInfo("FinancialAccount_Priority_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.None),
                New PropertyChangeActionInfo("FinancialAccount_Flag_Dimension_ID", PropertyChangeActionInfo.ExpansionMode.None)
            }
            sharedactions.AddPropertyChangeActions(MenuItem, ItemID, boi, PropertiesToSuggest)

            ' The item-security submenu is removed unless the user holds the role identified by
            ' that GUID or is an administrator.
            Dim itemSecurityMenu = sharedactions.MenuItem.FindMenuItem("ItemSecuritySettings")
            If itemSecurityMenu IsNot Nothing AndAlso
            Not boi.Portal.User.IsInRole("819a0c28-d301-4ba4-a4cd-eb82ff23618a") AndAlso
            Not boi.Portal.User.IsAdmin Then
                itemSecurityMenu.Enabled = False
                itemSecurityMenu.Remove()
                itemSecurityMenu = Nothing
            End If
            ' The relation action is added only when the submenu survives. It is wired to the
            ' security-setting business object and to the browse of its related-item property.
            If itemSecurityMenu IsNot Nothing Then
                Dim CompanyRelationInfo = boi.Portal.ConfigurationInfo.BusinessObjectInfos("cb143c50-ef3d-4b04-aafa-86d00e311519")
                AddSharedItemRelationAction(sharedactions,
                                            itemSecurityMenu, ItemID, boi,
                                            CompanyRelationInfo.PropertyInfos("ItemSecuritySetting_Related_Item_ID").BrowseGUID,
                                            CompanyRelationInfo.GUID, Nothing)

            End If
        End If
    End Sub

    Public Shared Sub OnSharedActionInvoke(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo, ActionMenuItem As SharedActions.ActionMenuItem)
        ' Handles only keys starting with "itemrelation:" that sit under the itemsecuritysettings
        ' submenu. Every other action is passed to the base class. The text after the colon
        ' selects add or remove; any other value does nothing.
        If ActionMenuItem.Key.StartsWith("itemrelation:", StringComparison.InvariantCultureIgnoreCase) AndAlso
           ActionMenuItem.FullKey.IndexOf(".itemsecuritysettings.", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
            Dim parts() As String = Split(ActionMenuItem.Key, ":")
            Select Case parts(1)
                Case "add"
                    Dim RelatedCompaniesBrowse As IEnumerable(Of Long)
                    Try
                        ' The hourglass is ended while the browse dialog is open. The Finally
                        ' block restores it even if the browse throws.
                        boi.Portal.Application.EndHourglass()
                        RelatedCompaniesBrowse = BrowseRelelatedItems(Nothing, Nothing, Nothing, "73282322-ad0b-4ad0-a08c-4af49deee133", Nothing, boi.Portal.Application.StartItem)
                    Finally
                        boi.Portal.Application.Hourglass()
                    End Try
                    ' Nothing means the browse was cancelled. MultiActionAnswer Cancel tells the
                    ' multi-item caller to stop as well.
                    If RelatedCompaniesBrowse Is Nothing Then
                        ActionMenuItem.ActionCallerInfo.MultiActionAnswer = MessageBoxButton.Cancel
                        Exit Sub
                    End If
                    ' For each selected account, item security is switched on if needed, and then
                    ' each browsed company not already linked gets a new relation row.
                    For Each FinancialAccountId In ActionMenuItem.ActionCallerInfo.RelatedItemIDRange
                        Dim FinancialAccount As FinancialAccount
                        FinancialAccount = boi.Portal.OpenItem(FinancialAccountId, BusinessItem.OpenStyle.Normal, Nothing)
                        Try
                            Dim FinancialAccountActive = CBool(FinancialAccount.Properties("FinancialAccount_ItemSecurityActive").Value)
                            If FinancialAccountActive <> True Then
                                FinancialAccount.Properties("FinancialAccount_ItemSecurityActive").Value = True
                                ' Saving passes OnBeforeSave because the account already has an
                                ' ID. SaveAndClose closes the item, which is why the Finally block
                                ' checks IsClosed before closing it.
                                FinancialAccount.SaveAndClose()
                            End If

                            ' Existing links are read once per account and matched against column
                            ' 0 to skip duplicates. For example, with existing {5,7} and browsed
                            ' {7,9}, only company 9 gets a new row.
                            Dim ExistingCompanies = boi.Portal.GetTable("SELECT ItemSecuritySetting_Related_Item_ID FROM terpItemsSecuritySettings WHERE ItemSecuritySetting_Item_ID = " & FinancialAccountId)
                            For Each CompanyID In RelatedCompaniesBrowse
                                If ExistingCompanies.GetRowIndex(CompanyID, 0) >= 0 Then
                                    Continue For
                                End If
                                Dim ItemSecuritySettingBI = boi.Portal.CreateItem("cb143c50-ef3d-4b04-aafa-86d00e311519", False)
                                ItemSecuritySettingBI.Properties("ItemSecuritySetting_Item_ID").Value = FinancialAccountId
                                ItemSecuritySettingBI.Properties("ItemSecuritySetting_Related_Item_ID").Value = CompanyID
                                ItemSecuritySettingBI.SaveAndClose()
                            Next
                        Finally
                            If FinancialAccount IsNot Nothing AndAlso Not FinancialAccount.IsClosed Then
                                FinancialAccount.Close()
                            End If
                        End Try
                    Next
                Case "remove"
                    ' Pairs each selected ID with its business-object ID at the same index, so
                    ' both ranges are expected to have the same length.
                    Dim sourceItems(ActionMenuItem.ActionCallerInfo.RelatedItemIDRange.Length - 1) As Nortavex.ObjectModel.ItemUniqueId
                    For index = 0 To ActionMenuItem.ActionCallerInfo.RelatedItemIDRange.Length - 1
                        sourceItems(index) = New Nortavex.ObjectModel.ItemUniqueId(ActionMenuItem.ActionCallerInfo.RelatedItemIDRange(index), ActionMenuItem.ActionCallerInfo.RelatedItemBOIDRange(index))
                    Next

                    Dim RelatedCompaniesBrowse As IEnumerable(Of Long)
                    Try
                        boi.Portal.Application.EndHourglass()
                        ' Unlike the add case, this call passes the relation table, its two key
                        ' columns and the source items instead of Nothing.
                        RelatedCompaniesBrowse = BrowseRelelatedItems("terpItemsSecuritySettings", "ItemSecuritySetting_Item_ID", "ItemSecuritySetting_Related_Item_ID", "73282322-ad0b-4ad0-a08c-4af49deee133", sourceItems, boi.Portal.Application.StartItem)
                    Finally
                        boi.Portal.Application.Hourglass()
                    End Try
                    If RelatedCompaniesBrowse Is Nothing Then
                        ActionMenuItem.ActionCallerInfo.MultiActionAnswer = MessageBoxButton.Cancel
                        Exit Sub
                    End If

                    ' Selects every relation row of the selected accounts that have at least one
                    ' link to a browsed company. Ordering by account ID keeps each account's rows
                    ' contiguous, which the grouping loop below relies on.
                    Dim ActiveSecurityTable = boi.Portal.GetTable("SELECT t1.ItemSecuritySetting_Item_ID, t1.ItemSecuritySetting_Related_Item_ID, t1.ItemSecuritySetting_ID, t1.ItemSecuritySetting_BOID FROM terpItemsSecuritySettings t1 " &
                                                                  "WHERE t1.ItemSecuritySetting_Item_ID IN (" & Join(Array.ConvertAll(ActionMenuItem.ActionCallerInfo.RelatedItemIDRange, Function(x) x.ToString), ",") & ") AND " &
                                                                  "EXISTS (SELECT 1 FROM terpItemsSecuritySettings t2 " &
                                                                  "WHERE t1.ItemSecuritySetting_Item_ID = t2.ItemSecuritySetting_Item_ID AND t2.ItemSecuritySetting_Related_Item_ID IN (" & Join(Array.ConvertAll(RelatedCompaniesBrowse.ToArray, Function(x) x.ToString), ",") & ")) " &
                                                                  "ORDER BY ItemSecuritySetting_Item_ID")
                    Dim CurrentAccount As FinancialAccount = Nothing
                    Dim DeletionExceptionOccured As Boolean = False
                    Try
                        ' The loop runs one step past the last row. That extra pass leaves
                        ' CurrentAccountId at 0 and acts as a sentinel that flushes the last
                        ' account.
                        For rowIndex = 0 To ActiveSecurityTable.RowCount

                            Dim CurrentAccountId As Long = 0
                            If rowIndex < ActiveSecurityTable.RowCount Then
                                CurrentAccountId = ActiveSecurityTable.GetValue(rowIndex, "ItemSecuritySetting_Item_ID")
                            End If
                            ' When the account changes, the previous one has its security flag
                            ' cleared and is saved only if every one of its rows was deleted.
                            ' Otherwise it is closed unchanged. For example, with links to 5 and 9
                            ' and browsed {5}, row 9 is kept, so the flag stays on.
                            If CurrentAccount Is Nothing OrElse CurrentAccount.ID <> CurrentAccountId Then
                                If CurrentAccount IsNot Nothing Then
                                    If Not DeletionExceptionOccured Then
                                        CurrentAccount.Properties("FinancialAccount_ItemSecurityActive").ManagedValue = False
                                        CurrentAccount.SaveAndClose()
                                    Else
                                        CurrentAccount.Close()
                                    End If
                                End If
                                ' Exit Sub on the sentinel still runs the Finally block.
                                If CurrentAccountId = 0 Then
                                    Exit Sub
                                End If
                                CurrentAccount = boi.Portal.OpenItem(CurrentAccountId, BusinessItem.OpenStyle.Normal, Nothing)
                                DeletionExceptionOccured = False
                            End If
                            Dim CurrentRelatedCompanyId As Long = ActiveSecurityTable.GetValue(rowIndex, "ItemSecuritySetting_Related_Item_ID")
                            If RelatedCompaniesBrowse.Contains(CurrentRelatedCompanyId) Then
                                Try
                                    ' The check uses the opened account's own security flag. The
                                    ' relation row is deleted only when no dependency exception is
                                    ' raised.
                                    CurrentAccount.AssertExistingDependencies({CurrentRelatedCompanyId})
                                    boi.Portal.DeleteItem(ActiveSecurityTable.GetValue(rowIndex, "ItemSecuritySetting_ID"), ActiveSecurityTable.GetValue(rowIndex, "ItemSecuritySetting_BOID"))
                                Catch ex As Exception When ex.Data.Contains("companyId")
                                    boi.Portal.Application.StartItem.MsgBox(ex.Message, "Prime", MessageBoxStyle.Critical, MessageBoxButtonStyle.OKOnly)
                                    DeletionExceptionOccured = True
                                End Try
                            Else
                                ' A row linking to a company that was not browsed stays, so the
                                ' account keeps security active.
                                DeletionExceptionOccured = True
                            End If
                        Next
                    Finally
                        If CurrentAccount IsNot Nothing Then
                            CurrentAccount.Close()
                        End If
                    End Try
                    Return
            End Select
        Else
            ReflectionInfo.InvokeBaseClass()
        End If
    End Sub

    ''' <summary>
    ''' Counts financial document items posting to this account whose document status is not
    ''' Deleted. It returns 0 for an unsaved account without querying.
    ''' </summary>
    Private Function GetNumberOfAccountingEntries() As Integer
        If ID = 0 Then
            Return 0
        End If
        Return Portal.GetSQLValue($"
SELECT COUNT(*)
FROM terpFinancialDocumentsItems
JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID = FinancialDocument_ID
WHERE FinancialDocumentItem_FinancialAccount_ID={ID} AND FinancialDocument_Status_Dimension_ID <> {Nortavex.Business.Constants.Finance.Dimensions.FinancialDocumentStatusDeleted.Id}")
    End Function

    ''' <summary>
    ''' Runs the same count as GetNumberOfAccountingEntries. Any non-zero result means the account
    ''' has entries; an unsaved account has none.
    ''' </summary>
    Private Function HasAccountingEntries() As Boolean
        If ID = 0 Then
            Return False
        End If
        Select Case CInt(Portal.GetSQLValue($"
SELECT COUNT(*)
FROM terpFinancialDocumentsItems
JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID = FinancialDocument_ID
WHERE FinancialDocumentItem_FinancialAccount_ID={ID} AND FinancialDocument_Status_Dimension_ID <> {Nortavex.Business.Constants.Finance.Dimensions.FinancialDocumentStatusDeleted.Id}"))
            Case 0
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Checks the counts for one company but ignores slot 1, whose product query is not filtered by
    ''' company. For example, {0,3,0,0,0} gives False, while {1,0,0,0,0} gives True.
    ''' </summary>
    Private Function HasSecurityDependencies(ByVal CompanyID As Long) As Boolean
        Dim arr() As Integer = GetNumbersOfDependencies(CompanyID)
        For i As Integer = 0 To arr.GetUpperBound(0)
            If arr(i) > 0 AndAlso i <> 1 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns five counts in this order: bank accounts, product variant prizes, sales, purchase
    ''' and financial document items. All five stay zero for an unsaved account. With "=", the
    ''' counts are for CompanyID. With any other sign, bank accounts are counted for the other
    ''' companies, and document counts are summed over every company except CompanyID.
    ''' </summary>
    Private Function GetNumbersOfDependencies(ByVal CompanyID As Long, Optional ByVal EqualSign As String = "=") As Integer()
        Dim vals(4) As Integer
        ' ModifiedGUID holds the numeric item ID returned for that GUID, and it is compared with
        ' the edit status dimension.
        Dim ModifiedGUID = Portal.GetItemIDbyGUID("3f7ad2d2-8d4e-4cd6-9d1c-99c27f3166e6")
        ' A sales document counts when it has no financial transfer and its edit status differs
        ' from that item. It also counts when it has a transfer, no delete transfer, and an edit
        ' status equal to that item.
        Dim utype1 As String = " AND ((SalesDocument_FinancialTransfer_ID IS NULL AND SalesDocument_Edit_Status_Dimension_ID <> " & ModifiedGUID & ") OR (SalesDocument_FinancialTransfer_ID IS NOT NULL AND SalesDocument_Delete_FinancialTransfer_ID IS NULL AND SalesDocument_Edit_Status_Dimension_ID=" & ModifiedGUID & "))"
        ' The purchase filter is derived by text replacement, so the purchase columns must mirror
        ' the sales column names exactly.
        Dim PurchaseQueries As String = utype1.Replace("Sales", "Purchase")
        Dim arr() As Object
        ' The Long ID converts to Boolean, so any non-zero ID runs the queries.
        If Me.ID Then
            If EqualSign = "=" Then
                ' Document counts include only dates on or after the start of the company's
                ' accounting period in process.
                Dim TimeString As String = OblaTec.BW2Browser.BusinessObjects.BusinessProperty.GetTimeStamp(GetDateStartAccountingPeriodInProcess(CompanyID), DateFormat.ShortDate)
                ' Runs five queries in one call. Their results arrive in arr in the same order and
                ' are copied slot for slot into vals.
                arr = Portal.GetSQLValues("SELECT COUNT(*) FROM terpBankAccounts WHERE BankAccount_FinancialAccount_ID=" & Me.ID & " AND BankAccount_Company_ID" & EqualSign & CompanyID,
                                         "SELECT COUNT(*) FROM terpProductsVariantsPrizes WHERE ProductVariantPrize_Sales_FinancialAccount_ID=" & Me.ID & "OR ProductVariantPrize_Purchase_FinancialAccount_ID=" & Me.ID,
                                         "SELECT COUNT(*) FROM terpSalesDocumentsItems INNER JOIN terpSalesDocuments ON SalesDocumentItem_SalesDocument_ID=SalesDocument_ID WHERE SalesDocumentItem_FinancialAccount_ID=" & Me.ID & " AND SalesDocument_Company_ID" & EqualSign & CompanyID & " AND SalesDocument_Date >=" & TimeString & utype1,
                                         "SELECT COUNT(*) FROM terpPurchaseDocumentsItems INNER JOIN terpPurchaseDocuments ON PurchaseDocumentItem_PurchaseDocument_ID=PurchaseDocument_ID WHERE PurchaseDocumentItem_FinancialAccount_ID=" & Me.ID & " AND PurchaseDocument_Company_ID" & EqualSign & CompanyID & " AND PurchaseDocument_Date >=" & TimeString & PurchaseQueries,
                                         "SELECT COUNT(*) FROM terpFinancialDocumentsItems INNER JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID=FinancialDocument_ID WHERE FinancialDocumentItem_FinancialAccount_ID=" & Me.ID & " AND FinancialDocument_Company_ID" & EqualSign & CompanyID & " AND FinancialDocument_Status_Dimension_ID <> " &
                                         Nortavex.Business.Constants.Finance.Dimensions.FinancialDocumentStatusDeleted.Id & " AND FinancialDocument_Date >=" & TimeString)
                For l As Integer = 0 To arr.GetUpperBound(0)
                    vals(l) = arr(l)
                Next
            Else
                ' The period start date differs per company, so the document queries below run
                ' once for each company other than CompanyID.
                Dim tb As Table = Portal.GetTable("SELECT Company_ID FROM terpCompanies WHERE Company_ID <>" & CompanyID)
                ' Only two queries run here, so the copy fills vals(0) and vals(1).
                arr = Portal.GetSQLValues("SELECT COUNT(*) FROM terpBankAccounts WHERE BankAccount_FinancialAccount_ID=" & Me.ID & " AND BankAccount_Company_ID" & EqualSign & CompanyID,
                                         "SELECT COUNT(*) FROM terpProductsVariantsPrizes WHERE ProductVariantPrize_Sales_FinancialAccount_ID=" & Me.ID & "OR ProductVariantPrize_Purchase_FinancialAccount_ID=" & Me.ID)
                For l As Integer = 0 To arr.GetUpperBound(0)
                    vals(l) = arr(l)
                Next
                Dim SalesCount As Integer
                Dim PurchaseCount As Integer
                Dim FinancialCount As Integer
                ' Sums each company's document counts. For example, sales counts of 4 and 1 for
                ' two companies give vals(2) = 5. With no other companies, slots 2 to 4 stay 0.
                For i As Integer = 0 To tb.RowCount - 1
                    Dim CompanyID2 As Long = tb.GetValue(i, "Company_ID")
                    Dim TimeString As String = OblaTec.BW2Browser.BusinessObjects.BusinessProperty.GetTimeStamp(GetDateStartAccountingPeriodInProcess(CompanyID2), DateFormat.ShortDate)
                    arr = Portal.GetSQLValues(
                                "SELECT COUNT(*) FROM terpSalesDocumentsItems INNER JOIN terpSalesDocuments ON SalesDocumentItem_SalesDocument_ID=SalesDocument_ID WHERE SalesDocumentItem_FinancialAccount_ID=" & Me.ID & " AND SalesDocument_Company_ID=" & CompanyID2 & " AND SalesDocument_Date >=" & TimeString & utype1,
                                "SELECT COUNT(*) FROM terpPurchaseDocumentsItems INNER JOIN terpPurchaseDocuments ON PurchaseDocumentItem_PurchaseDocument_ID=PurchaseDocument_ID WHERE PurchaseDocumentItem_FinancialAccount_ID=" & Me.ID & " AND PurchaseDocument_Company_ID=" & CompanyID2 & " AND PurchaseDocument_Date >=" & TimeString & PurchaseQueries,
                                "SELECT COUNT(*) FROM terpFinancialDocumentsItems INNER JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID=FinancialDocument_ID WHERE FinancialDocumentItem_FinancialAccount_ID=" & Me.ID & " AND FinancialDocument_Company_ID=" & CompanyID2 & " AND FinancialDocument_Status_Dimension_ID <> " &
                                Nortavex.Business.Constants.Finance.Dimensions.FinancialDocumentStatusDeleted.Id & " AND FinancialDocument_Date >=" & TimeString)
                    SalesCount += arr(0)
                    PurchaseCount += arr(1)
                    FinancialCount += arr(2)
                Next
                vals(2) = SalesCount
                vals(3) = PurchaseCount
                vals(4) = FinancialCount
            End If
        End If
        Return vals
    End Function

End Class
End Namespace
