' Excel-sheet imports for accounts, contacts, personnel, products, warehouse positions and
' projects, each a subclass of ImportBase that overrides its hooks. OnImport overrides read sheet
' layout, such as the column of a group-membership header, and then hand over to the base import.
' OnSetProperty overrides resolve or hold back single column values and set Cancel. OnImportItem
' flags items whose ID is 0 as needing activation. OnAfterSaveItem adds extra SQL and items to the
' shared DBScript, addressing unsaved items through ResolveID resolver strings because they have
' no numeric ID yet.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports XL = OblaTec.BW2Browser.Tools.OfficeIntegration.Excel

Namespace ImportExport.FromExcel
#Region " Classes "
    ''' <summary>
    ''' Imports account rows matched on Account_Number. The number is written by a separate UPDATE
    ''' after each save, and new accounts can also be given group identifiers.
    ''' </summary>
    Public Class ImportAccounts
        Inherits ImportBase

        ''' <summary>
        ''' Maps an item GUID to the integer account number held back in OnSetProperty, for use in
        ''' OnAfterSaveItem.
        ''' </summary>
        Protected m_Accounts As New Hashtable
        ''' <summary>
        ''' Column of the AccountIsMemberOfGroups header cell, or 0 when the sheet has no such
        ''' header; 0 turns group creation off.
        ''' </summary>
        Protected m_AccountGroupesColumnIndex As Integer = 0
        Protected m_IdentifierHelper As SharedClasses.IdentifierHelper = Nothing

        Public Sub New(ByVal BItem As BusinessItem, ByVal BOGUID As String, Optional ByVal AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem, BOGUID, "", AdditionalProperties)
            Me.ImportName = "ImportAccounts"
            Me.UpdateColumnName = "Account_Number"

            Me.m_IdentifierHelper = New SharedClasses.IdentifierHelper(BItem.Portal, "02")
            Me.m_IdentifierHelper.DefaultCode = "ExcelImport"
            Me.m_IdentifierHelper.DefaultCaption = "Excel Import"
        End Sub

        Protected Overrides Sub OnImport(ByVal DBS As DBScript)
            ' The header lookup runs before MyBase.OnImport so the column index is known before
            ' the base import starts. When Find returns Nothing the index stays 0.
            Dim range As XL.Workbook.Sheet.Range = Me.Sheet.Find("AccountIsMemberOfGroups")

            If range IsNot Nothing Then
                Me.m_AccountGroupesColumnIndex = range.Cell.ColumnIndex
            End If
            MyBase.OnImport(DBS)
        End Sub

        Protected Overrides Sub OnImportItem(ByVal DBS As BW2Browser.Database.DBScript, ByVal BItem As BW2Browser.BusinessObjects.BusinessItem)
            MyBase.OnImportItem(DBS, BItem)

            ' An ID of 0 means the item is not stored yet. Only newly created accounts get the
            ' activation flag; updated accounts keep theirs.
            If BItem.ID = 0 Then
                BItem.Properties("Account_ImportRequiresActivation").ManagedValue = True
            End If
        End Sub

        Protected Overrides Sub OnSetProperty(ByVal ToBItem As BW2Browser.BusinessObjects.BusinessItem, ByVal Prop As BW2Browser.Infos.PropertyInfo, ByVal Value As String, ByRef Cancel As Boolean)
            Select Case Prop.Name
                Case "Account_Number"
                    ' Cancel keeps the base from putting the value on the item. The number is kept
                    ' by GUID instead, e.g. cell "1200" stores 1200, and CInt throws on text such
                    ' as "A12".
                    Cancel = True
                    Me.m_Accounts(ToBItem.GUID) = CInt(Value)
            End Select
        End Sub

        Protected Overrides Sub OnAfterSaveItem(ByVal DBS As Database.DBScript, ByVal BItem As BusinessObjects.BusinessItem)
            ' Count > 0 means at least one row has reached the Account_Number case of
            ' OnSetProperty.
            If Me.m_Accounts.Count > 0 Then
                If BItem.ID = 0 Then
                    ' A new item has no Account_ID yet, so the WHERE clause uses the resolver
                    ' string built from its GUID.
                    DBS.AddSQL("UPDATE terpAccounts SET Account_Number = " & CInt(Me.m_Accounts(BItem.GUID)) & " WHERE Account_ID = " & ResolveID.GetResolverString(DBS, BItem.GUID))
                Else
                    DBS.AddSQL("UPDATE terpAccounts SET Account_Number = " & CInt(Me.m_Accounts(BItem.GUID)) & " WHERE Account_ID = " & BItem.ID)
                End If
            End If

            ' Groups are created only for new accounts and only when the header was found. The
            ' cell is read from the current data row.
            If Me.m_AccountGroupesColumnIndex > 0 AndAlso BItem.ID = 0 Then
                Me.m_IdentifierHelper.CreateIdentifiers(DBS, BItem.GUID, Me.GetValue(Me.m_ExcelDataRowIndex, Me.m_AccountGroupesColumnIndex))
            End If

        End Sub
    End Class

    ''' <summary>
    ''' Imports account contacts, matched on AccountContact_InterfaceKey1. Each contact is attached
    ''' to an account looked up by account number, and moving an existing contact to another account
    ''' is refused.
    ''' </summary>
    Public Class ImportAccountsContacts : Inherits ImportBase
        Protected m_ContactsGroupesColumnIndex As Integer = 0
        Protected m_IdentifierHelper As SharedClasses.IdentifierHelper = Nothing

        Public Sub New(ByVal BItem As BusinessItem, ByVal BOGUID As String, Optional ByVal AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem, BOGUID, "", AdditionalProperties)
            Me.ImportName = "ImportContacts"
            Me.UpdateColumnName = "AccountContact_InterfaceKey1"

            Me.m_IdentifierHelper = New SharedClasses.IdentifierHelper(BItem.Portal, "02")
            Me.m_IdentifierHelper.DefaultCode = "ExcelImport"
            Me.m_IdentifierHelper.DefaultCaption = "Excel Import"
        End Sub

        Protected Overrides Sub OnImportItem(ByVal DBS As BW2Browser.Database.DBScript, ByVal BItem As BW2Browser.BusinessObjects.BusinessItem)
            MyBase.OnImportItem(DBS, BItem)

            If BItem.ID = 0 Then
                BItem.Properties("AccountContact_ImportRequiresActivation").ManagedValue = True
            End If
        End Sub

        Protected Overrides Sub OnSetProperty(ByVal ToBItem As BW2Browser.BusinessObjects.BusinessItem, ByVal Prop As BW2Browser.Infos.PropertyInfo, ByVal Value As String, ByRef Cancel As Boolean)
            Select Case Prop.Name
                Case "AccountContact_Account_ID"
                    Cancel = True

                    ' FindID looks up the value through the property's browse, using the
                    ' "[{Account_Number}]" template; a result of 0 means no account matched.
                    Dim AccountID As Long = Me.FindID(Prop.BrowseGUID, Value, "[{Account_Number}]")

                    If AccountID = 0 Then
                        ' Replace with start 1, count -1 and CompareMethod.Text replaces every
                        ' occurrence of the placeholder, ignoring case.
                        Throw New Exception(Replace(m_BItem.GetCaptionByKey("AccountNotExisting"), "[{AccountNumber}]", Value, 1, -1, CompareMethod.Text))
                    ElseIf (Me.ImportOption = ImportOptionEnum.OverrideExistingData OrElse Me.ImportOption = ImportOptionEnum.OverrideOnlyExistingData) AndAlso ToBItem.ID <> 0 Then
                        ' The stored account differs from the one in the sheet, so the row fails
                        ' instead of re-linking the contact.
                        If ToBItem.Properties("AccountContact_Account_ID").ManagedValue <> AccountID Then
                            Dim msg As String = Me.m_BItem.GetCaptionByKey("AccountUpdateNotAllowed")
                            Dim ItemOldAccountNumber As String = String.Empty
                            ' The old account is opened read-only just to put its number in the
                            ' message; if it cannot be opened, the number stays empty.
                            Dim ItemOldAccount As BusinessItem = Me.BusinessItem.OpenItem(CLng(ToBItem.Properties("AccountContact_Account_ID").Value), BusinessObjects.BusinessItem.OpenStyle.OpenReadOnly, Nothing)

                            If ItemOldAccount IsNot Nothing Then
                                ItemOldAccountNumber = ItemOldAccount.Properties("Account_Number").Value
                            End If
                            Throw New Exception(Replace(msg, "[{AccountNumber}]", ItemOldAccountNumber, 1, -1, CompareMethod.Text))
                        End If
                    End If

                    ' This is reached only when the account exists and no account change was
                    ' refused.
                    ToBItem.Properties("AccountContact_Account_ID").ManagedValue = AccountID
            End Select
        End Sub

        Protected Overrides Sub OnImport(ByVal DBS As DBScript)
            Dim range As XL.Workbook.Sheet.Range = Me.Sheet.Find("ContactsIsMemberOfGroups")

            If range IsNot Nothing Then
                Me.m_ContactsGroupesColumnIndex = range.Cell.ColumnIndex
            End If
            MyBase.OnImport(DBS)
        End Sub

        Protected Overrides Sub OnAfterSaveItem(ByVal DBS As Database.DBScript, ByVal BItem As BusinessObjects.BusinessItem)
            MyBase.OnAfterSaveItem(DBS, BItem)

            ' Group identifiers are added after the base post-save work and only for contacts
            ' created in this run.
            If BItem.ID = 0 AndAlso Me.m_ContactsGroupesColumnIndex > 0 Then
                Me.m_IdentifierHelper.CreateIdentifiers(DBS, BItem.GUID, Me.GetValue(Me.m_ExcelDataRowIndex, Me.m_ContactsGroupesColumnIndex))
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Imports personnel contacts and only sets the activation flag on new ones.
    ''' </summary>
    Public Class ImportPersonnelContacts : Inherits ImportBase

        Public Sub New(ByVal BItem As BusinessItem, ByVal BOGUID As String, Optional ByVal AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem, BOGUID, "", AdditionalProperties)
            Me.ImportName = "ImportPersonnelContacts"
        End Sub

        Protected Overrides Sub OnImportItem(ByVal DBS As BW2Browser.Database.DBScript, ByVal BItem As BW2Browser.BusinessObjects.BusinessItem)
            MyBase.OnImportItem(DBS, BItem)

            If BItem.ID = 0 Then
                BItem.Properties("PersonnelContact_ImportRequiresActivation").ManagedValue = True
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Imports personnel matched on User_Code. After each save it sets the password from the
    ''' constructor value and creates email accounts from numbered Personnel_Email columns.
    ''' </summary>
    Public Class ImportPersonnels : Inherits ImportBase

        ''' <summary>
        ''' Initial password given to every imported user, whether new or existing.
        ''' </summary>
        Private m_InitialPWD As String = ""

        Public Sub New(ByVal BItem As BusinessItem, ByVal BOGUID As String, ByVal InitialPassword As String, Optional ByVal AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem, BOGUID, "", AdditionalProperties)
            Me.ImportName = "ImportPersonnels"
            Me.m_InitialPWD = InitialPassword
            Me.UpdateColumnName = "User_Code"
        End Sub

        Protected Overrides Sub OnImportItem(ByVal DBS As BW2Browser.Database.DBScript, ByVal BItem As BW2Browser.BusinessObjects.BusinessItem)
            MyBase.OnImportItem(DBS, BItem)

            If BItem.ID = 0 Then
                BItem.Properties("Personnel_ImportRequiresActivation").ManagedValue = True
            End If
        End Sub
        Protected Overrides Sub OnAfterSaveItem(ByVal DBS As Database.DBScript, ByVal BItem As BusinessObjects.BusinessItem)
            MyBase.OnAfterSaveItem(DBS, BItem)

            Dim pwd As String = ""

            If BItem.ID = 0 Then
                ' New users are addressed by resolver string and existing ones by ID. SetPassword
                ' returns the password it actually set.
                pwd = Me.m_BItem.Portal.User.SetPassword(ResolveID.GetResolverString(DBS, BItem.GUID), DBS, Me.m_InitialPWD)
            Else
                pwd = Me.m_BItem.Portal.User.SetPassword(BItem.ID, DBS, Me.m_InitialPWD)
            End If

            ' A returned password that differs from the initial one is logged with the item GUID
            ' only, not with the password.
            If pwd <> Me.m_InitialPWD Then
                Me.m_BItem.Portal.Trace.Log("IMPORT Personnels - Password for User (" & BItem.GUID & ") reset", Me.m_BItem)
            End If

            ' r is True until the first non-empty email, so only that one becomes the default.
            Dim r As Boolean = True
            Dim i As Integer = 1
            ' Columns are probed as Personnel_Email1, Personnel_Email2 and so on, stopping at the
            ' first missing number. With Email1, Email2 and Email4, Email4 is never read; if
            ' Email1 is empty and Email2 is filled, Email2 becomes the default.
            Do While Me.Columns.ContainsKey("Personnel_Email" & i)
                Dim Email As String = Me.GetValue(Me.m_ExcelDataRowIndex, "Personnel_Email" & i)

                If Email <> "" Then
                    Me.CreateEmailAccount(DBS, BItem.GUID, Email, r)
                    r = False
                End If

                i += 1
            Loop

        End Sub

        ''' <summary>
        ''' Creates an item from a fixed business-object GUID, linked to the personnel item by
        ''' resolver. When AsDefault is set, it also writes that item's ID to the personnel record.
        ''' </summary>
        Protected Overridable Sub CreateEmailAccount(ByVal DBS As Database.DBScript, ByVal BItemGUID As String, ByVal Email As String, ByVal AsDefault As Boolean)
            If Email <> "" Then
                Dim r As New ResolveID(New Nortavex.ObjectModel.ItemUniqueId(BItemGUID), True)
                Dim BItem As BusinessItem = Me.BusinessItem.Portal.CreateItem("63a64d54-52a0-4ef5-b103-4f155d84e205", True)

                BItem.Properties("EmailAccount_Item_ID").ManagedValue = r
                ' Stores the numeric ID of the business object being imported (m_BOGUID) next to
                ' the item link.
                BItem.Properties("EmailAccount_Item_BOID").ManagedValue = Me.BusinessItem.Portal.GetItemIDbyGUID(Me.m_BOGUID)
                BItem.Properties("EmailAccount_Email").ManagedValue = Email

                If AsDefault Then
                    BItem.Properties("EmailAccount_IsDefault").ManagedValue = True
                End If

                ' The new item is saved into the script first, because the UPDATE below refers to
                ' it through its own resolver string.
                BItem.SaveAndCloseToDBScript(DBS, False)

                If AsDefault Then
                    DBS.AddSQL("UPDATE terpPersonnels SET Personnel_Default_EmailAccount_ID=" & ResolveID.GetResolverString(DBS, BItem.GUID) & " WHERE Personnel_ID=" & r.ResolverString(DBS))
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Personnel import that also fills AccountContact_ properties. It requires the User_Code and
    ''' AccountContact_Account_ID columns and mirrors values between the Personnel_ and
    ''' AccountContact_ property names.
    ''' </summary>
    Public Class ImportExternalPersonnels : Inherits ImportPersonnels
        Public Sub New(ByVal BItem As BusinessItem, ByVal BOGUID As String, ByVal InitialPassword As String, Optional ByVal AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem, BOGUID, InitialPassword, AdditionalProperties)
            Me.ImportName = "ImportExternalPersonnels"
        End Sub

        Protected Overrides Sub OnCheckColumnsAvailable(ByRef Message As String)
            MyBase.OnCheckColumnsAvailable(Message)

            Me.CheckColumnAvailable("User_Code", Message)
            Me.CheckColumnAvailable("AccountContact_Account_ID", Message)
        End Sub

        ''' <summary>
        ''' Resolves the account number like the contacts import, but without checking for an
        ''' account change on existing items.
        ''' </summary>
        Protected Overrides Sub OnSetProperty(ByVal ToBItem As BW2Browser.BusinessObjects.BusinessItem, ByVal Prop As BW2Browser.Infos.PropertyInfo, ByVal Value As String, ByRef Cancel As Boolean)
            Select Case Prop.Name
                Case "AccountContact_Account_ID"
                    Cancel = True

                    Dim AccountID As Long = Me.FindID(Prop.BrowseGUID, Value, "[{Account_Number}]")

                    If AccountID = 0 Then
                        Throw New Exception(Replace(m_BItem.GetCaptionByKey("AccountNotExisting"), "[{AccountNumber}]", Value, 1, -1, CompareMethod.Text))
                    End If
                    ToBItem.Properties("AccountContact_Account_ID").ManagedValue = AccountID
            End Select
        End Sub

        ''' <summary>
        ''' After each property is set, its twin under the other prefix is copied, provided that
        ''' twin exists and IsManaged is False. For example, Personnel_Phone is copied to
        ''' AccountContact_Phone, and AccountContact_Phone to Personnel_Phone.
        ''' </summary>
        Protected Overrides Sub OnAfterSetProperty(ByVal ToBItem As BW2Browser.BusinessObjects.BusinessItem, ByVal Prop As BW2Browser.Infos.PropertyInfo)
            MyBase.OnAfterSetProperty(ToBItem, Prop)

            Dim adaptProp As String = Prop.Name

            If ToBItem.Properties.Exists(Prop.Name) Then
                If Prop.Name.StartsWith("Personnel_") Then
                    adaptProp = "AccountContact_" & Prop.Name.Substring("Personnel_".Length)
                ElseIf Prop.Name.StartsWith("AccountContact_") Then
                    adaptProp = "Personnel_" & Prop.Name.Substring("AccountContact_".Length)
                End If

                If ToBItem.Properties.Exists(adaptProp) AndAlso Not ToBItem.Properties(adaptProp).IsManaged Then
                    ToBItem.Properties(adaptProp).ManagedValue = ToBItem.Properties(Prop.Name).Value
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Imports accounts and their contacts from one sheet. Rows are grouped by an account key, so
    ''' rows with the same key create one account and one contact each.
    ''' </summary>
    Public Class ImportAccountAndContacts : Inherits ImportAccounts
        ''' <summary>
        ''' Contact columns found for the contact business object, filled by OnImport and used by
        ''' SetValues.
        ''' </summary>
        Protected m_ContactProperties As New Hashtable
        ''' <summary>
        ''' Business-object GUID used to create contacts and to find their properties and required
        ''' columns.
        ''' </summary>
        Protected m_ContactGUID As String = "131c25cc-2c4b-4f8a-8783-551db4613042"
        ''' <summary>
        ''' Account key mapped to the account: its Long ID for existing accounts, or a ResolveID for
        ''' accounts created in this run.
        ''' </summary>
        Protected m_AccountsKeys As New Hashtable
        Protected m_AccountKey As String = ""
        ''' <summary>
        ''' Key of the last saved account row; a row with an empty key adds its contact to that
        ''' account.
        ''' </summary>
        Protected m_PreviousKey As String = ""
        ''' <summary>
        ''' Column of the ContactsIsMemberOfGroups header, or 0 when absent; set in OnImport.
        ''' </summary>
        Protected m_ContactsGroupesColumnIndex As Integer = 0
        Protected m_ContactIdentifierHelper As SharedClasses.IdentifierHelper = Nothing

        Public Sub New(ByVal BItem As BusinessItem, ByVal BOGUID As String, Optional ByVal AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem, BOGUID, AdditionalProperties)
            Me.ImportName = "ImportAccountsAndContacts"

            Me.m_ContactIdentifierHelper = New SharedClasses.IdentifierHelper(BItem.Portal, "02")
            Me.m_ContactIdentifierHelper.DefaultCode = "ExcelImport"
            Me.m_ContactIdentifierHelper.DefaultCaption = "Excel Import"
        End Sub

        Protected Overrides Sub OnCheckColumnsAvailable(ByRef Message As String)
            MyBase.OnCheckColumnsAvailable(Message)
            ' The contact object's required columns are checked as well, since each row also
            ' creates a contact.
            Me.CheckRequiredColumnsAvailable(Me.m_ContactGUID, Message)
        End Sub

        Protected Overrides Sub OnCheckRequiredColumnsAvailable(PropName As String, ByRef Cancel As Boolean)
            MyBase.OnCheckRequiredColumnsAvailable(PropName, Cancel)

            ' The contact's account link is set by CreateContact, not read from the sheet, so that
            ' column is not required.
            If PropName = "AccountContact_Account_ID" Then
                Cancel = True
            End If
        End Sub

        Protected Overrides Sub OnImport(ByVal DBS As DBScript)
            Dim range As XL.Workbook.Sheet.Range = Me.Sheet.Find("ContactsIsMemberOfGroups")

            If range IsNot Nothing Then
                Me.m_ContactsGroupesColumnIndex = range.Cell.ColumnIndex
            End If

            ' The contact columns are read before the base import starts; a sheet with none of
            ' them is rejected.
            Me.m_ContactProperties = GetProperties(Me.m_BItem.Portal.ConfigurationInfo.BusinessObjectInfos(Me.m_ContactGUID))

            If Me.m_ContactProperties.Count <= 0 Then
                Throw New Exception(Me.BusinessItem.GetCaptionByKey("ExcelErrorNoContactColumns"))
            End If
            MyBase.OnImport(DBS)
        End Sub

        Protected Overrides Sub OnBeforeImportItem(ByVal DBS As BW2Browser.Database.DBScript, ByRef Cancel As Boolean)
            MyBase.OnBeforeImportItem(DBS, Cancel)

            Dim s As String = Me.GetValue(Me.m_ExcelDataRowIndex, "Account_LastName")

            ' GetValue may return Nothing, so it is set to "" before the comparison.
            If s Is Nothing Then s = ""

            If s <> "" Then
                ' The key joins the trimmed last name with whichever address columns exist,
                ' separated by ";". With only LastName, Street and City columns, "Smith", "Main 1"
                ' and "Bern" give "Smith;Main 1;Bern".
                Me.m_AccountKey = Trim(s)


                If Me.Columns.ContainsKey("Account_AddressLine1") Then
                    Me.m_AccountKey &= ";" & Trim(Me.GetValue(Me.m_ExcelDataRowIndex, "Account_AddressLine1"))
                End If

                If Me.Columns.ContainsKey("Account_Street") Then
                    Me.m_AccountKey &= ";" & Trim(Me.GetValue(Me.m_ExcelDataRowIndex, "Account_Street"))
                End If

                If Me.Columns.ContainsKey("Account_PostalCode") Then
                    Me.m_AccountKey &= ";" & Trim(Me.GetValue(Me.m_ExcelDataRowIndex, "Account_PostalCode"))
                End If

                If Me.Columns.ContainsKey("Account_City") Then
                    Me.m_AccountKey &= ";" & Trim(Me.GetValue(Me.m_ExcelDataRowIndex, "Account_City"))
                End If

                If Me.Columns.ContainsKey("Account_Country_Dimension_ID") Then
                    Me.m_AccountKey &= ";" & Trim(Me.GetValue(Me.m_ExcelDataRowIndex, "Account_Country_Dimension_ID"))
                End If
            End If

            ' m_AccountKey is only overwritten when a last name is present. A blank-name row after
            ' an earlier key therefore keeps that key and goes to the lookup below; only a blank
            ' row before any key reaches this branch.
            If Me.m_AccountKey = "" Then
                Cancel = True

                If Me.m_PreviousKey = "" Then
                    Throw New Exception(Me.m_BItem.GetCaptionByKey("NoAccountKey"))
                End If

                ' La ligne merge avec le compte précédent
                Me.CreateContact(DBS, Me.m_PreviousKey)
            Else
                ' A key seen before creates no second account. Cancel skips the row's account
                ' item, and only its contact is added to the stored account.
                If Me.m_AccountsKeys.ContainsKey(Me.m_AccountKey) Then
                    Cancel = True
                    Me.CreateContact(DBS, Me.m_AccountsKeys(Me.m_AccountKey))
                End If
            End If
        End Sub

        Protected Overrides Sub OnAfterSaveItem(ByVal DBS As Database.DBScript, ByVal BItem As BusinessObjects.BusinessItem)
            MyBase.OnAfterSaveItem(DBS, BItem)

            ' r holds the numeric ID, or, for a new account, a ResolveID, so contacts can point at
            ' it before it has an ID.
            Dim r As Object = BItem.ID

            If BItem.ID = 0 Then
                ' L'item est nouveau, pas encore de ID
                r = New ResolveID(BItem.UniqueId, True)

                ' Along with a new account, a contact is created only when the row's contact last
                ' name is not blank; existing accounts get no contact here.
                If Trim(Me.GetValue(Me.m_ExcelDataRowIndex, "AccountContact_LastName")) <> "" Then
                    Me.CreateContact(DBS, r)
                End If
            End If
            ' Recording the key lets later rows with the same key, or with a blank name, attach
            ' their contacts to this account.
            Me.m_AccountsKeys(Me.m_AccountKey) = r
            Me.m_PreviousKey = Me.m_AccountKey
        End Sub

        ''' <summary>
        ''' AccountID is either a Long or a ResolveID, and it is stored unchanged in the contact's
        ''' account link.
        ''' </summary>
        Protected Overridable Sub CreateContact(ByVal DBS As Database.DBScript, ByVal AccountID As Object)
            Dim contactBItem As BusinessItem = Me.BusinessItem.CreateItem(Me.m_ContactGUID, True)

            contactBItem.Properties("AccountContact_Account_ID").ManagedValue = AccountID
            contactBItem.Properties("AccountContact_ImportRequiresActivation").ManagedValue = True


            ' The contact's other properties come from the current row, using the contact columns
            ' collected in OnImport.
            Me.SetValues(contactBItem, Me.m_ContactProperties, "")
            contactBItem.SaveAndCloseToDBScript(DBS, False)

            ' Group identifiers use the new contact's GUID, so the contact is saved into the
            ' script first.
            If Me.m_ContactsGroupesColumnIndex > 0 Then
                Me.m_ContactIdentifierHelper.CreateIdentifiers(DBS, contactBItem.GUID, Me.GetValue(Me.m_ExcelDataRowIndex, Me.m_ContactsGroupesColumnIndex))
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Imports products matched on Product_Code and requires the Product_Code and Product_Unit_ID
    ''' columns.
    ''' </summary>
    Public Class ImportProducts
        Inherits ImportBase

        Public Sub New(ByVal BItem As BusinessItem, ByVal BOGUID As String, Optional ByVal AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem, BOGUID, "", AdditionalProperties)
            Me.ImportName = "ImportProducts"
            Me.UpdateColumnName = "Product_Code"
        End Sub

        Protected Overrides Sub OnCheckColumnsAvailable(ByRef Message As String)
            MyBase.OnCheckColumnsAvailable(Message)

            Me.CheckColumnAvailable("Product_Code", Message)
            Me.CheckColumnAvailable("Product_Unit_ID", Message)
        End Sub
        Protected Overrides Sub OnImportItem(ByVal DBS As BW2Browser.Database.DBScript, ByVal BItem As BW2Browser.BusinessObjects.BusinessItem)
            MyBase.OnImportItem(DBS, BItem)

            If BItem.ID = 0 Then
                BItem.Properties("Product_ImportRequiresActivation").ManagedValue = True
            End If
        End Sub
    End Class

    Public Class ImportWarehousePositions
        Inherits ImportBase

        Public Sub New(ByVal BItem As BusinessItem, ByVal BOGUID As String, Optional ByVal AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem, BOGUID, "", AdditionalProperties)
            Me.ImportName = "ImportWarehousePositions"
        End Sub

        ''' <summary>
        ''' Checks the five columns that every warehouse position row must have.
        ''' </summary>
        Protected Overrides Sub OnCheckColumnsAvailable(ByRef Message As String)
            Me.CheckColumnAvailable("WarehousePlaceItem_Company_ID", Message)
            Me.CheckColumnAvailable("WarehousePlaceItem_CompanySite_ID", Message)
            Me.CheckColumnAvailable("WarehousePlaceItem_Warehouse_ID", Message)
            Me.CheckColumnAvailable("WarehousePlaceItem_WarehousePlace_ID", Message)
            Me.CheckColumnAvailable("WarehousePlaceItem_Quantity", Message)

        End Sub
        Protected Overrides Sub OnImportItem(ByVal DBS As BW2Browser.Database.DBScript, ByVal BItem As BW2Browser.BusinessObjects.BusinessItem)
            MyBase.OnImportItem(DBS, BItem)

            ' New positions get the current time as DateIn and a status ID looked up from a fixed
            ' item GUID; existing positions keep both.
            If BItem.ID = 0 Then
                BItem.Properties("WarehousePlaceItem_ImportRequiresActivation").ManagedValue = True
                BItem.Properties("WarehousePlaceItem_DateIn").Value = Date.Now
                BItem.Properties("WarehousePlaceItem_Status_Dimension_ID").Value = Me.BusinessItem.Portal.GetItemIDbyGUID("a5ae5899-5495-4934-9618-51565742b1b8")
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Imports projects matched on Project_Code. Accounts are resolved by number, and the code is
    ''' written by a separate UPDATE after each save.
    ''' </summary>
    Public Class ImportProjects
        Inherits ImportBase

        ''' <summary>
        ''' Maps an item GUID to the Project_Code text held back in OnSetProperty.
        ''' </summary>
        Protected m_Projects As New Hashtable

        Public Sub New(ByVal BItem As BusinessItem, ByVal BOGUID As String, Optional ByVal AdditionalProperties As Hashtable = Nothing)
            MyBase.New(BItem, BOGUID, "", AdditionalProperties)
            Me.ImportName = "ImportProjects"
            Me.UpdateColumnName = "Project_Code"
        End Sub

        Protected Overrides Sub OnCheckColumnsAvailable(ByRef Message As String)
            MyBase.OnCheckColumnsAvailable(Message)

            Me.CheckColumnAvailable("Project_Name", Message)
            Me.CheckColumnAvailable("Project_Execution_Personnel_ID", Message)
        End Sub
        Protected Overrides Sub OnImportItem(ByVal DBS As BW2Browser.Database.DBScript, ByVal BItem As BW2Browser.BusinessObjects.BusinessItem)
            MyBase.OnImportItem(DBS, BItem)

            If BItem.ID = 0 Then
                BItem.Properties("Project_ImportRequiresActivation").ManagedValue = True
            End If
        End Sub
        Protected Overrides Sub OnSetProperty(ByVal ToBItem As BW2Browser.BusinessObjects.BusinessItem, ByVal Prop As BW2Browser.Infos.PropertyInfo, ByVal Value As String, ByRef Cancel As Boolean)
            Select Case Prop.Name
                Case "Project_Account_ID"
                    Cancel = True

                    ' Same lookup as for contacts: the account number goes through the property's
                    ' browse, and 0 means not found.
                    Dim AccountID As Long = Me.FindID(Prop.BrowseGUID, Value, "[{Account_Number}]")

                    If AccountID = 0 Then
                        Throw New Exception(Replace(Me.m_BItem.GetCaptionByKey("AccountNotExisting"), "[{AccountNumber}]", Value, 1, -1, CompareMethod.Text))
                    End If
                    ToBItem.Properties("Project_Account_ID").ManagedValue = AccountID
                Case "Project_Code"
                    Cancel = True
                    ' The code is kept out of the item and written by SQL in OnAfterSaveItem.
                    Me.m_Projects(ToBItem.GUID) = Value
            End Select
        End Sub

        Protected Overrides Sub OnAfterSaveItem(ByVal DBS As Database.DBScript, ByVal BItem As BusinessObjects.BusinessItem)
            If Me.m_Projects.Count > 0 Then
                If BItem.ID = 0 Then
                    ' Unlike the account number, the code is text, so it goes through
                    ' BW2Global.CDBStr before being put into the SQL. New projects are addressed
                    ' by resolver string.
                    DBS.AddSQL("UPDATE terpProjects SET Project_Code=" & BW2Global.CDBStr(Me.m_Projects(BItem.GUID)) & " WHERE Project_ID = " & ResolveID.GetResolverString(DBS, BItem.GUID))
                Else
                    DBS.AddSQL("UPDATE terpProjects SET Project_Code=" & BW2Global.CDBStr(Me.m_Projects(BItem.GUID)) & " WHERE Project_ID = " & BItem.ID)
                End If
            End If
        End Sub

    End Class
#End Region
End Namespace
