' Converts a personnel contact into an account, an individual account or a contact under a company
' account, chosen either by the user or from which of last name and company name are filled. Each
' public conversion may ask for confirmation on the first item of a run. It then checks for
' duplicates with a SQL count and a Yes/No prompt, and builds a new item whose values are copied
' by property-name prefix through SetProperties and SetSpecialProperties. All writes are queued on
' one DBScript inside a transaction and applied by a single Execute at the end: saving the new
' item, repointing related records in UpdateItemID, and deleting the contact in CleanupConversion.
' New items are referred to by ResolveID resolver strings, so later statements in the same script
' can name them before the script has run.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database

Namespace Personnels.Contacts
Public Class ContactBase
    Inherits AccountRelatedBase

#Region "Constructor"

    ''' <summary>
    ''' Cleared by ConvertToAppropriateAccountTypes after its own combined prompt, so the conversion
    ''' it dispatches to skips its per-type confirmation. While True, each public conversion asks on
    ''' the first item of a run.
    ''' </summary>
    Private m_AskToConvert As Boolean = True

#End Region

#Region "Methods"

    ''' <summary>
    ''' Adds property-change menu actions for PersonnelContact_Active and the priority and flag
    ''' dimension IDs. They are added only when the shared actions already hold a "propertychange"
    ''' menu item; otherwise nothing is added.
    ''' </summary>
    Public Shared Sub OnAddActionsMenu(ByVal sharedactions As BW2Browser.BusinessObjects.SharedActions, ByVal ItemID As Long, ByVal boi As BW2Browser.Infos.BusinessObjectInfo)

        If (sharedactions.MenuItem.KeyExists("propertychange")) Then
            Dim prt As BW2Browser.Tools.MenuItem = sharedactions.MenuItem("propertychange")
            Dim props() As BW2Browser.Tools.PropertyChangeActionInfo = {New BW2Browser.Tools.PropertyChangeActionInfo("PersonnelContact_Active", BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.None, False), _
                                                                        New BW2Browser.Tools.PropertyChangeActionInfo, _
                                                                        New BW2Browser.Tools.PropertyChangeActionInfo("PersonnelContact_Priority_Dimension_ID", BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.None, False), _
                                                                        New BW2Browser.Tools.PropertyChangeActionInfo("PersonnelContact_Flag_Dimension_ID", BW2Browser.Tools.PropertyChangeActionInfo.ExpansionMode.None, False)}
            sharedactions.AddPropertyChangeActions(prt, ItemID, boi, props)
        End If

    End Sub

    ''' <summary>
    ''' Chooses the conversion from which names are filled. Company and last name go to
    ''' ConvertToAccountContact, company only goes to ConvertCompanyInfoToAccount, and last name
    ''' only goes to ConvertToPrivateAccount. With neither, nothing is queued. Example: company
    ''' "Alpha" with an empty last name creates a company account named Alpha.
    ''' </summary>
    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.None)>
    Public Sub ConvertToAppropriateAccountTypes()

        ' Only the first item of a multi-action shows this combined prompt, and m_AskToConvert is
        ' cleared before it so the dispatched method does not ask again. For a single action the
        ' flag stays True and the dispatched method asks instead. No marks the run as cancelled
        ' through MultiActionAnswer.
        If (ActionCallerInfo.IsMultiAction AndAlso ActionCallerInfo.IsFirst) Then
            m_AskToConvert = False
            If (MsgBox("ReallyConvertToAppropriateAccountTypes", "Prime", BW2Browser.Forms.MessageBoxStyle.Question, BW2Browser.Forms.MessageBoxButtonStyle.YesNo, Nothing, "") = BW2Browser.Forms.MessageBoxButton.No) Then
                ActionCallerInfo.MultiActionAnswer = BW2Browser.Forms.MessageBoxButton.Cancel
                Return
            End If
        End If

        Dim HasLastName As Boolean = (CStr(Properties("PersonnelContact_LastName").Value) <> "")
        Dim HasCompanyName As Boolean = (CStr(Properties("PersonnelContact_Company_Name").Value) <> "")

        If (HasCompanyName) Then
            If (HasLastName) Then
                ConvertToAccountContact()
            Else
                ConvertCompanyInfoToAccount()
            End If
        Else
            If (HasLastName) Then
                ConvertToPrivateAccount()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds an account from the contact's personal fields and does not set the individual flag.
    ''' The duplicate check uses InfoType.Personnel, which counts individual accounts with the same
    ''' last name and city.
    ''' </summary>
    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.None)>
    Public Sub ConvertToAccount()

        ' The prompt appears only for the first item and only while m_AskToConvert is True. No
        ' cancels the run through MultiActionAnswer.
        If (ActionCallerInfo.IsFirst AndAlso m_AskToConvert AndAlso MsgBox("ReallyConvertToAccounts", "Prime", BW2Browser.Forms.MessageBoxStyle.Question, BW2Browser.Forms.MessageBoxButtonStyle.YesNo, Nothing, "") = BW2Browser.Forms.MessageBoxButton.No) Then
            ActionCallerInfo.MultiActionAnswer = BW2Browser.Forms.MessageBoxButton.Cancel
            Return
        End If

        ' False means either an empty last name or a declined duplicate warning. In both cases
        ' nothing is queued for this item.
        If (DoCreateAccount(InfoType.Personnel, "AccountExistsCreateAnywayQuestion", "ConvertToAccount") = False) Then
            Return
        End If
        ' The transaction is opened and set to commit on Execute before any statement is added.
        ' The new account, the repointed records and the deletion of this contact are therefore
        ' applied together when Execute runs.
        Dim dbs As DBScript = Portal.CreateDBScript
        dbs.AddBeginTransaction()
        dbs.AddCommitAllTransactionsOnExecute()
        ' The resolver string stands for the new account's ID inside the script. UpdateItemID and
        ' CleanupConversion branch on whether the ID string they receive is numeric, as an
        ' existing ID is.
        Dim ids As String = ConvertToAccountUsePersonnelInfo(dbs).ResolverString(dbs)
        ' UpdateItemID must be queued before CleanupConversion. CleanupConversion reads this
        ' contact's activities and links from the database at call time and then queues their
        ' removal and the deletion of the contact itself.
        UpdateItemID(Properties("PersonnelContact_ID").Value, ids, dbs)
        CleanupConversion(dbs, ids)
        dbs.Execute()

    End Sub

    ''' <summary>
    ''' Same flow as ConvertToAccount, except that the new account is flagged as individual and the
    ''' duplicate prompt uses the private-account message and title keys.
    ''' </summary>
    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.None)>
    Public Sub ConvertToPrivateAccount()

        If (ActionCallerInfo.IsFirst AndAlso m_AskToConvert AndAlso MsgBox("ReallyConvertToPrivateAccounts", "Prime", BW2Browser.Forms.MessageBoxStyle.Question, BW2Browser.Forms.MessageBoxButtonStyle.YesNo, Nothing, "") = BW2Browser.Forms.MessageBoxButton.No) Then
            ActionCallerInfo.MultiActionAnswer = BW2Browser.Forms.MessageBoxButton.Cancel
            Return
        End If

        If (DoCreateAccount(InfoType.Personnel, "PrivateAccountExistsCreateAnywayQuestion", "ConvertToAccountIndividual") = False) Then
            Return
        End If
        Dim dbs As DBScript = Portal.CreateDBScript
        dbs.AddBeginTransaction()
        dbs.AddCommitAllTransactionsOnExecute()
        Dim ids As String = ConvertToPrivateAccountUsePersonnelInfo(dbs).ResolverString(dbs)
        UpdateItemID(Properties("PersonnelContact_ID").Value, ids, dbs)
        CleanupConversion(dbs, ids)
        dbs.Execute()

    End Sub

    ''' <summary>
    ''' Attaches the person to a company account. An existing non-individual account with the same
    ''' company name and city is reused; otherwise one is created from the company fields. With a
    ''' last name, a contact under that account is created too; without one, records move to the
    ''' account alone. An empty company name means nothing is queued or executed.
    ''' </summary>
    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.None)>
    Public Sub ConvertToAccountContact()

        If (ActionCallerInfo.IsFirst AndAlso m_AskToConvert AndAlso MsgBox("ReallyConvertToAccountContacts", "Prime", BW2Browser.Forms.MessageBoxStyle.Question, BW2Browser.Forms.MessageBoxButtonStyle.YesNo, Nothing, "") = BW2Browser.Forms.MessageBoxButton.No) Then
            ActionCallerInfo.MultiActionAnswer = BW2Browser.Forms.MessageBoxButton.Cancel
            Return
        End If

        Dim HasLastName As Boolean = (CStr(Properties("PersonnelContact_LastName").Value) <> "")

        ' The duplicate-contact check runs only when there is a last name. A declined warning
        ' stops before any account lookup.
        If (HasLastName) Then
            If (DoCreateContact() = False) Then
                Return
            End If
        End If

        Dim AccountID As Long = 0
        Dim CompanyName As String = CStr(Properties("PersonnelContact_Company_Name").Value)

        If (CompanyName <> "") Then
            Dim sql As String = "SELECT Account_ID FROM terpAccounts "
            sql += " WHERE Account_BOID=" & Portal.GetItemIDbyGUID("ac83260e-4585-4df0-bc37-8c90649a4e27")
            sql += " AND Account_IsIndividualAccount=0"
            sql += " AND LOWER(Account_LastName)=" & FormatText(CompanyName, "lower", True)
            ' Appending "" turns a Nothing string into an empty one before it is formatted into
            ' the filter.
            sql += " AND LOWER(Account_City)=" & FormatText(CStr(Properties("PersonnelContact_Company_City").Value) & "", "lower", True)
            ' This lookup only matches non-individual accounts. A result of 0 means a
            ' new company account is created.
            AccountID = CLng(GetSQLValue(sql))

            Dim dbs As DBScript = Portal.CreateDBScript
            dbs.AddBeginTransaction()
            dbs.AddCommitAllTransactionsOnExecute()

            ' AccountIDObj holds either the Long of an existing account or the ResolveID of the
            ' account being created, and is handed unchanged to the contact's account reference.
            ' ChkInfoAccountID is its string form, used in the SQL updates.
            Dim AccountIDObj As Object = AccountID
            Dim ChkInfoAccountID As String = ""

            If (AccountID = 0) Then
                AccountIDObj = ConvertToAccountUseCompanyInfo(dbs)
                ChkInfoAccountID = DirectCast(AccountIDObj, ResolveID).ResolverString(dbs)
            Else
                ChkInfoAccountID = CStr(AccountID)
            End If

            If (HasLastName) Then
                Dim ids As ResolveID = ConvertToAccountContactInternal(dbs, AccountIDObj)
                ' Passing ChkInfoAccountID makes UpdateItemID write the new contact into the
                ' contact columns and the account into the account columns.
                UpdateItemID(Properties("PersonnelContact_ID").Value, ids.ResolverString(dbs), dbs, ChkInfoAccountID)
            Else
                ' Without a last name no contact is created, so records are repointed to the
                ' account as their new owner.
                UpdateItemID(Properties("PersonnelContact_ID").Value, ChkInfoAccountID, dbs)
            End If

            ' CleanupConversion receives the account ID here, so document links are compared
            ' against the account's own links and interface mappings move to the account. Example:
            ' reusing account 57 passes "57", a numeric string, so that account's links are
            ' loaded.
            CleanupConversion(dbs, ChkInfoAccountID)
            dbs.Execute()
        End If

    End Sub

    ''' <summary>
    ''' Creates a contact under an account the user picks in a browse dialog, instead of one matched
    ''' by company name and city.
    ''' </summary>
    <BW2Browser.BusinessObjects.CallableAction(BW2Browser.BusinessObjects.CallableActionMode.None)>
    Public Sub ConvertToContactChooseCompany()

        Dim AccountID As Long = 0
        Dim BtnReply As BW2Browser.Forms.MessageBoxButton
        ' In a multi-action, only the first item shows the browse dialog. The choice is stored in
        ' CustomData and marked with YesToAll, so later items reuse it without asking. Cancel or
        ' no selection cancels the whole run.
        If (ActionCallerInfo.MultiActionAnswer <> BW2Browser.Forms.MessageBoxButton.YesToAll) Then
            ' Browse returns the chosen ID, and BtnReply receives the button pressed. Only Ok
            ' together with a nonzero ID counts as a choice.
            AccountID = Browse("ac83260e-4585-4df0-bc37-8c90649a4e27", 0, "", "", BtnReply)
            If (BtnReply = BW2Browser.Forms.MessageBoxButton.Ok AndAlso AccountID <> 0) Then
                ActionCallerInfo.CustomData("Account_ID") = AccountID
                ActionCallerInfo.MultiActionAnswer = BW2Browser.Forms.MessageBoxButton.YesToAll
            Else
                ActionCallerInfo.MultiActionAnswer = BW2Browser.Forms.MessageBoxButton.Cancel
                Return
            End If
        Else
            AccountID = CLng(ActionCallerInfo.CustomData("Account_ID"))
        End If

        If (ActionCallerInfo.MultiActionAnswer <> BW2Browser.Forms.MessageBoxButton.YesToAll) Then
            Return
        End If

        ' A missing last name or a declined duplicate warning skips only this item. The account
        ' choice stored in CustomData stays available for later items.
        If (DoCreateContact() = False) Then
            Return
        End If

        Dim dbs As DBScript = Portal.CreateDBScript
        dbs.AddBeginTransaction()
        dbs.AddCommitAllTransactionsOnExecute()

        Dim ids As ResolveID = ConvertToAccountContactInternal(dbs, CLng(ActionCallerInfo.CustomData("Account_ID")))
        Dim spids As String = ids.ResolverString(dbs)
        Dim ChkInfoAccountID As String = CStr(AccountID)

        ' Records get the new contact plus the chosen account. CleanupConversion is given the
        ' contact's resolver string rather than the account ID, so its link comparison and
        ' interface-mapping move are made against the new contact.
        UpdateItemID(Properties("PersonnelContact_ID").Value, spids, dbs, ChkInfoAccountID)
        CleanupConversion(dbs, ids.ResolverString(dbs))
        dbs.Execute()

    End Sub

#Region "Overridables"

#Region "Private"

    ''' <summary>
    ''' Counterpart of ConvertToAccount that builds the account from the company fields. It is
    ''' reached only through ConvertToAppropriateAccountTypes, when a company name exists but no
    ''' last name.
    ''' </summary>
    Private Sub ConvertCompanyInfoToAccount()

        If (ActionCallerInfo.IsFirst AndAlso m_AskToConvert AndAlso MsgBox("ReallyConvertToAccounts", "Prime", BW2Browser.Forms.MessageBoxStyle.Question, BW2Browser.Forms.MessageBoxButtonStyle.YesNo, Nothing, "") = BW2Browser.Forms.MessageBoxButton.No) Then
            ActionCallerInfo.MultiActionAnswer = BW2Browser.Forms.MessageBoxButton.Cancel
            Return
        End If

        If (DoCreateAccount(InfoType.Company, "AccountExistsCreateAnywayQuestion", "ConvertToAccount") = False) Then
            Return
        End If
        Dim dbs As DBScript = Portal.CreateDBScript
        dbs.AddBeginTransaction()
        dbs.AddCommitAllTransactionsOnExecute()
        Dim ids As String = ConvertToAccountUseCompanyInfo(dbs).ResolverString(dbs)
        UpdateItemID(Properties("PersonnelContact_ID").Value, ids, dbs)
        CleanupConversion(dbs, ids)
        dbs.Execute()

    End Sub

    ''' <summary>
    ''' Returns whether to go on creating an account. An empty name returns False. Otherwise it
    ''' counts accounts with the same lowercase last name and city, separated by the individual
    ''' flag: 0 for company, nonzero for personnel. Only a match triggers the Yes/No prompt; with no
    ''' match the Select falls through to True.
    ''' </summary>
    Private Function DoCreateAccount(ByVal Type As InfoType, ByVal MessageKey As String, ByVal MessageTitleKey As String) As Boolean
        Select Case Type
            Case InfoType.Company
                Dim AccountName As String = CStr(Properties("PersonnelContact_Company_Name").Value) & ""
                If (AccountName = "") Then
                    Return False
                End If
                ' The text shown adds the city after a comma only when one is set, e.g. "Alpha,
                ' Riverton" or just "Alpha". The SQL filter includes the city either way.
                Dim AccountNameCity As String = AccountName
                Dim sql As String = "SELECT COUNT(Account_ID) FROM terpAccounts "
                sql += " WHERE Account_BOID=" & Portal.GetItemIDbyGUID("ac83260e-4585-4df0-bc37-8c90649a4e27")
                sql += " AND Account_IsIndividualAccount=0"
                sql += " AND LOWER(Account_LastName)=" & FormatText(AccountName, "lower", True)
                Dim City As String = CStr(Properties("PersonnelContact_Company_City").Value) & ""
                sql += " AND LOWER(Account_City)=" & FormatText(City, "lower", True)
                If (City <> "") Then
                    AccountNameCity &= ", " & City
                End If
                If (CInt(GetSQLValue(sql)) > 0) Then
                    Dim msg As String = GetCaptionByKey(MessageKey)
                    ' The [{ExistingAccount}] placeholder in the caption looked up by MessageKey
                    ' is replaced without regard to case.
                    msg = Replace(msg, "[{ExistingAccount}]", AccountNameCity, , , CompareMethod.Text)
                    If (MsgBox(msg, MessageTitleKey, BW2Browser.Forms.MessageBoxStyle.Question, BW2Browser.Forms.MessageBoxButtonStyle.YesNo, Nothing, "") = BW2Browser.Forms.MessageBoxButton.Yes) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Case InfoType.Personnel
                Dim LName As String = CStr(Properties("PersonnelContact_LastName").Value) & ""
                If (LName = "") Then
                    Return False
                End If
                Dim City As String = CStr(Properties("PersonnelContact_City").Value) & ""
                Dim LNameCity As String = LName
                If (City <> "") Then
                    LNameCity &= ", " & City
                End If
                Dim sql As String = "SELECT COUNT(Account_ID) FROM terpAccounts "
                sql += " WHERE Account_BOID=" & Portal.GetItemIDbyGUID("ac83260e-4585-4df0-bc37-8c90649a4e27")
                sql += " AND Account_IsIndividualAccount<>0"
                sql += " AND LOWER(Account_LastName)=" & FormatText(LName, "lower", True)
                sql += " AND LOWER(Account_City)=" & FormatText(City, "lower", True)
                If (CInt(GetSQLValue(sql)) > 0) Then
                    Dim msg As String = GetCaptionByKey(MessageKey)
                    msg = Replace(msg, "[{ExistingAccount}]", LNameCity, , , CompareMethod.Text)
                    If (MsgBox(msg, MessageTitleKey, BW2Browser.Forms.MessageBoxStyle.Question, BW2Browser.Forms.MessageBoxButtonStyle.YesNo, Nothing, "") = BW2Browser.Forms.MessageBoxButton.Yes) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Same duplicate check as DoCreateAccount, but against contacts. An empty last name returns
    ''' False, so callers treat it like a declined prompt.
    ''' </summary>
    Private Function DoCreateContact() As Boolean
        Dim LName As String = CStr(Properties("PersonnelContact_LastName").Value) & ""
        If (LName = "") Then
            Return False
        End If
        Dim City As String = CStr(Properties("PersonnelContact_City").Value) & ""
        Dim LNameCity As String = LName
        If (City <> "") Then
            LNameCity &= ", " & City
        End If
        Dim sql As String = "SELECT COUNT(AccountContact_ID) FROM terpAccountsContacts "
        sql += " WHERE AccountContact_BOID=" & Portal.GetItemIDbyGUID("131c25cc-2c4b-4f8a-8783-551db4613042")
        sql += " AND LOWER(AccountContact_LastName)=" & FormatText(LName, "lower", True)
        sql += " AND LOWER(AccountContact_City)=" & FormatText(City, "lower", True)
        If (CInt(GetSQLValue(sql)) > 0) Then
            Dim msg As String = GetCaptionByKey("ContactExistsCreateAnywayQuestion")
            msg = Replace(msg, "[{ExistingContact}]", LNameCity, , , CompareMethod.Text)
            If (MsgBox(msg, "ConvertToAccountContact", BW2Browser.Forms.MessageBoxStyle.Question, BW2Browser.Forms.MessageBoxButtonStyle.YesNo, Nothing, "") = BW2Browser.Forms.MessageBoxButton.Yes) Then
                Return True
            Else
                Return False
            End If
        End If
        Return True
    End Function

    Private Function ConvertToPrivateAccountUsePersonnelInfo(ByVal dbs As DBScript) As ResolveID
        ' The item is created from the same GUID whose ID the duplicate checks compare against
        ' Account_BOID.
        Dim bi As BusinessItem = CreateItem("ac83260e-4585-4df0-bc37-8c90649a4e27", False)
        SetProperties(bi, "Account_", InfoType.Personnel)
        ' The individual flag is set last, through ManagedValue. SetProperties writes only
        ' properties that are not managed.
        bi.Properties("Account_IsIndividualAccount").ManagedValue = True
        bi.SaveAndCloseToDBScript(dbs, False)
        ' The item is saved into the script, not yet to the database. Its UniqueId wrapped in
        ' ResolveID lets later statements in the script refer to it.
        Return New ResolveID(bi.UniqueId)
    End Function

    Private Function ConvertToAccountUsePersonnelInfo(ByVal dbs As DBScript) As ResolveID
        Dim bi As BusinessItem = CreateItem("ac83260e-4585-4df0-bc37-8c90649a4e27", False)
        SetProperties(bi, "Account_", InfoType.Personnel)
        bi.SaveAndCloseToDBScript(dbs, False)
        Return New ResolveID(bi.UniqueId)
    End Function

    Private Function ConvertToAccountUseCompanyInfo(ByVal dbs As DBScript) As ResolveID
        Dim bi As BusinessItem = CreateItem("ac83260e-4585-4df0-bc37-8c90649a4e27", False)
        SetProperties(bi, "Account_", InfoType.Company)
        ' Set after the copy so the account's last name is the company name, whatever
        ' SetProperties wrote there.
        bi.Properties("Account_LastName").Value = Properties("PersonnelContact_Company_Name").Value
        bi.SaveAndCloseToDBScript(dbs, False)
        Return New ResolveID(bi.UniqueId)
    End Function

    ''' <summary>
    ''' Creates the contact from the personal fields. SetSpecialProperties returns early for the
    ''' AccountContact_ prefix, so language, function, department and the account link are copied
    ''' here explicitly. accountID may be a Long or a ResolveID.
    ''' </summary>
    Private Function ConvertToAccountContactInternal(ByVal dbs As DBScript, ByVal accountID As Object) As ResolveID
        Dim bi As BusinessItem = CreateItem("131c25cc-2c4b-4f8a-8783-551db4613042", False)
        SetProperties(bi, "AccountContact_", InfoType.Personnel)
        bi.Properties("AccountContact_Language_Dimension_ID").Value = Properties("PersonnelContact_Language_Dimension_ID").Value
        bi.Properties("AccountContact_Function").Value = Properties("PersonnelContact_Company_Function").Value
        bi.Properties("AccountContact_Department").Value = Properties("PersonnelContact_Company_Department").Value
        bi.Properties("AccountContact_Account_ID").Value = accountID

        bi.SaveAndCloseToDBScript(dbs, False)
        Return New ResolveID(bi.UniqueId)
    End Function

    ''' <summary>
    ''' Copies this contact's values onto ForBItem by renaming properties: the source prefix is
    ''' stripped and ForBItemPropNamePrefix is put in its place. SetSpecialProperties then handles
    ''' the numbered phone, fax, mobile, pager, email and website slots.
    ''' </summary>
    Private Sub SetProperties(ByVal ForBItem As BusinessItem, ByVal ForBItemPropNamePrefix As String, ByVal Info As InfoType)

        Select Case Info
            Case InfoType.Company
                For Each prop As BW2Browser.BusinessObjects.BusinessProperty In Properties.GetProperties
                    ' For company info only PersonnelContact_Company_* properties are used,
                    ' matched without regard to case. Example: PersonnelContact_Company_City
                    ' becomes Account_City.
                    If (prop.Name.StartsWith("personnelcontact_company_", StringComparison.InvariantCultureIgnoreCase)) Then
                        Dim propName As String = ForBItemPropNamePrefix & prop.Name.Substring("personnelcontact_company_".Length)
                        ' Target properties that do not exist or are managed are skipped without
                        ' error.
                        If (ForBItem.Properties.Exists(propName) AndAlso ForBItem.Properties(propName).IsManaged = False) Then
                            ForBItem.Properties(propName).Value = prop.Value
                        End If
                    End If
                Next
                SetSpecialProperties(ForBItem, ForBItemPropNamePrefix, Info)
            Case InfoType.Personnel
                For Each prop As BW2Browser.BusinessObjects.BusinessProperty In Properties.GetProperties
                    ' For personnel info the company properties are excluded, so
                    ' PersonnelContact_City maps to Account_City and the company city is not
                    ' copied over it.
                    If (prop.Name.StartsWith("personnelcontact_", StringComparison.InvariantCultureIgnoreCase) AndAlso Not prop.Name.StartsWith("personnelcontact_company_", StringComparison.InvariantCultureIgnoreCase)) Then
                        Dim propName As String = ForBItemPropNamePrefix & prop.Name.Substring("personnelcontact_".Length)
                        If (ForBItem.Properties.Exists(propName) AndAlso ForBItem.Properties(propName).IsManaged = False) Then
                            ForBItem.Properties(propName).Value = prop.Value
                        End If
                    End If
                Next
                SetSpecialProperties(ForBItem, ForBItemPropNamePrefix, Info)
        End Select

    End Sub

    Private Sub CleanupConversion(ByVal dbs As DBScript, ByVal ids As String)
        ' Both tables are read immediately, before the script runs, so they list what is linked to
        ' this contact at call time.
        Dim tblActivities As BW2Browser.Tools.Table = GetTable("SELECT Activity_ID, Activity_BOID FROM terpActivities WHERE Activity_PersonnelContact_ID=" & ID)
        Dim tblLinks As BW2Browser.Tools.Table = GetTable("SELECT DocumentLink_ID, DocumentLink_BOID,DocumentLink_Document_ID FROM terpDocumentsLinks WHERE DocumentLink_Item_ID=" & ID)
        Dim tblLinks2 As BW2Browser.Tools.Table
        ' The target's links are loaded only when ids is numeric, as for an existing item.
        ' Otherwise tblLinks2 stays Nothing and every link takes the server-event path.
        If IsNumeric(ids) Then
            tblLinks2 = GetTable("SELECT DocumentLink_ID, DocumentLink_BOID,DocumentLink_Document_ID FROM terpDocumentsLinks WHERE DocumentLink_Item_ID=" & ids)
        End If

        ' Each activity of this contact gets a delete server event queued on the script, carrying
        ' the activity's ID and BOID and the current user's ID.
        For i As Integer = 0 To tblActivities.RowCount - 1
            Portal.PostServerEvent(dbs, BW2Global.ServerEventEnum.DeleteEvent, CLng(tblActivities.GetValue(i, 0)), CLng(tblActivities.GetValue(i, 1)), Portal.User.ID, Long.MaxValue, "", "")
        Next
        For i As Integer = 0 To tblLinks.RowCount - 1
            ' A link whose document (column 2) already appears among the target's links is deleted
            ' directly. Any other link gets a delete server event.
            If Not tblLinks2 Is Nothing AndAlso tblLinks2.GetRowIndex(CLng(tblLinks.GetValue(i, 2)), 2) >= 0 Then
                dbs.AddDeleteItemUnchecked(CLng(tblLinks.GetValue(i, 0)), CLng(tblLinks.GetValue(i, 1)))
            Else
                Portal.PostServerEvent(dbs, BW2Global.ServerEventEnum.DeleteEvent, CLng(tblLinks.GetValue(i, 0)), CLng(tblLinks.GetValue(i, 1)), Portal.User.ID, Long.MaxValue, "", "")
            End If
        Next
        ' Interface mappings move to the new ID, and their BOID is taken from tbw2Items by
        ' subquery so it matches whichever item that ID names.
        dbs.AddSQL("UPDATE terpInterfacesMappings SET InterfaceMapping_Item_ID=" & ids & ", InterfaceMapping_Item_BOID=(SELECT Item_BOID FROM tbw2Items WHERE Item_ID=" & ids & ") WHERE InterfaceMapping_Item_ID=" & ID)
        ' The contact itself is deleted as the last queued step.
        dbs.AddDeleteItemUnchecked(ID, BusinessObject)
        If (Reserved) Then
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Queues statements that move records owned by this contact to the converted item. NewID may
    ''' be a numeric ID or a resolver string.
    ''' </summary>
    Private Sub UpdateItemID(ByVal OldID As Object, ByVal NewID As Object, ByVal dbs As DBScript, Optional ByVal AccountID As String = "")
        Dim strOldID As String = CStr(OldID)
        Dim strNewID As String = CStr(NewID)
        Select Case strOldID
            ' Nothing is queued when the old ID is empty, "0" or equal to the new ID, or when the
            ' new ID is empty or "0".
            Case "", "0", strNewID, Nothing
                Return
            Case Else
                Select Case strNewID
                    Case "", "0", Nothing
                        Return
                    Case Else
                        ' Without AccountID, records point at the new ID as an account and both
                        ' contact columns are cleared. With AccountID, the new ID goes into the
                        ' contact column and AccountID into the account column. Relations are
                        ' updated for both the first and the second side.
                        If (AccountID = "") Then
                            dbs.AddSQL("UPDATE terpActivities SET Activity_PersonnelContact_ID=NULL, Activity_AccountContact_ID=NULL, Activity_Account_ID=" & strNewID & " WHERE Activity_PersonnelContact_ID=" & ID)
                            dbs.AddSQL("UPDATE terpDiscussions SET Discussion_PersonnelContact_ID=NULL, Discussion_AccountContact_ID=NULL, Discussion_Account_ID=" & strNewID & " WHERE Discussion_PersonnelContact_ID=" & ID)
                            dbs.AddSQL("UPDATE terpAccountsRelations SET AccountRelation_First_PersonnelContact_ID=NULL, AccountRelation_First_AccountContact_ID=NULL, AccountRelation_First_Account_ID=" & strNewID & " WHERE AccountRelation_First_PersonnelContact_ID=" & ID)
                            dbs.AddSQL("UPDATE terpAccountsRelations SET AccountRelation_Second_PersonnelContact_ID=NULL, AccountRelation_Second_AccountContact_ID=NULL, AccountRelation_Second_Account_ID=" & strNewID & " WHERE AccountRelation_Second_PersonnelContact_ID=" & ID)
                        Else
                            dbs.AddSQL("UPDATE terpActivities SET Activity_PersonnelContact_ID=NULL, Activity_AccountContact_ID=" & strNewID & ", Activity_Account_ID=" & AccountID & " WHERE Activity_PersonnelContact_ID=" & ID)
                            dbs.AddSQL("UPDATE terpDiscussions SET Discussion_PersonnelContact_ID=NULL, Discussion_AccountContact_ID=" & strNewID & ", Discussion_Account_ID=" & AccountID & " WHERE Discussion_PersonnelContact_ID=" & ID)
                            dbs.AddSQL("UPDATE terpAccountsRelations SET AccountRelation_First_PersonnelContact_ID=NULL, AccountRelation_First_AccountContact_ID=" & strNewID & ", AccountRelation_First_Account_ID=" & AccountID & " WHERE AccountRelation_First_PersonnelContact_ID=" & ID)
                            dbs.AddSQL("UPDATE terpAccountsRelations SET AccountRelation_Second_PersonnelContact_ID=NULL, AccountRelation_Second_AccountContact_ID=" & strNewID & ", AccountRelation_Second_Account_ID=" & AccountID & " WHERE AccountRelation_Second_PersonnelContact_ID=" & ID)
                        End If
                        ' Document links move to the new ID in both cases. CleanupConversion then
                        ' handles each link from its own table, read beforehand.
                        dbs.AddSQL("UPDATE terpDocumentsLinks SET DocumentLink_Item_ID=" & strNewID & " WHERE DocumentLink_Item_ID=" & ID)
                        ' When NewID is numeric, as for an existing account, the old item's mobile
                        ' favorites are deleted. Otherwise favorites and replication mappings
                        ' follow the new ID.
                        If IsNumeric(NewID) Then
                            dbs.AddSQL("DELETE FROM terpFavoritesMobile WHERE FavoriteMobile_Item_ID=" & strOldID)
                        Else
                            dbs.AddSQL("UPDATE terpFavoritesMobile SET FavoriteMobile_Item_ID=" & strNewID & " WHERE FavoriteMobile_Item_ID=" & strOldID)
                            dbs.AddSQL("UPDATE terpReplicationsMappings SET ReplicationMapping_Item_ID=" & strNewID & " WHERE ReplicationMapping_Item_ID=" & strOldID)
                        End If
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Fills the numbered contact slots and Remarks of an account. Contacts, identified by the
    ''' AccountContact_ prefix, get only the generic copy.
    ''' </summary>
    Private Sub SetSpecialProperties(ByVal ForBItem As BusinessItem, ByVal ForBItemPropNamePrefix As String, ByVal Type As InfoType)
        If (ForBItemPropNamePrefix = "AccountContact_") Then
            Return
        End If
        ' Number of numbered target slots per kind, e.g. Account_Phone1 to Account_Phone4. The
        ' same numbers are passed as the source counts.
        Dim PhoneCount As Integer = 4
        Dim FaxCount As Integer = 2
        Dim MobileCount As Integer = 2
        Dim EmailCount As Integer = 4
        Dim PagerCount As Integer = 2
        Dim WebsiteCount As Integer = 2
        Dim RemarksPropName As String = ForBItemPropNamePrefix & "Remarks"

        Select Case Type
            ' For company info the generic copy has already filled the target from the company
            ' fields. Personal values now fill the slots that are still empty, and values that do
            ' not fit go to Remarks.
            Case InfoType.Company
                SetPropertyValue(ForBItem, ForBItemPropNamePrefix & "State", "PersonnelContact_Region")

                SetPropertyValueWhereEmpty(ForBItem, ForBItemPropNamePrefix, "Phone", PhoneCount, "PersonnelContact_Phone", 4, RemarksPropName)

                ' True means leftovers were written under a "Fax: " heading, so Fax2 is appended
                ' without one. Otherwise Fax2 is appended with its own heading.
                If (SetPropertyValueWhereEmpty(ForBItem, ForBItemPropNamePrefix, "Fax", FaxCount, "PersonnelContact_Fax", 2, RemarksPropName)) Then
                    AppendPropertyValue(ForBItem, ForBItemPropNamePrefix & "Remarks", ForBItemPropNamePrefix & "Fax2", "")
                Else
                    AppendPropertyValue(ForBItem, ForBItemPropNamePrefix & "Remarks", ForBItemPropNamePrefix & "Fax2", vbNewLine & vbNewLine & "Fax: ")
                End If

                ' Target mobile slots are named NoMobileNumbers1 and NoMobileNumbers2;
                ' SetPropertyValueWhereEmpty relabels their Remarks heading as "Mobile".
                If (SetPropertyValueWhereEmpty(ForBItem, ForBItemPropNamePrefix, "NoMobileNumbers", MobileCount, "PersonnelContact_Mobile", 2, RemarksPropName)) Then
                    AppendPropertyValue(ForBItem, ForBItemPropNamePrefix & "Remarks", ForBItemPropNamePrefix & "Mobile1", "")
                    AppendPropertyValue(ForBItem, ForBItemPropNamePrefix & "Remarks", ForBItemPropNamePrefix & "Mobile2", "")
                Else
                    AppendPropertyValue(ForBItem, ForBItemPropNamePrefix & "Remarks", ForBItemPropNamePrefix & "Mobile1", vbNewLine & vbNewLine & "Mobile: ")
                    AppendPropertyValue(ForBItem, ForBItemPropNamePrefix & "Remarks", ForBItemPropNamePrefix & "Mobile2", vbNewLine & vbNewLine & "Mobile: ")
                End If

                SetPropertyValueWhereEmpty(ForBItem, ForBItemPropNamePrefix, "NoPagerNumbers", PagerCount, "PersonnelContact_Pager", 2, RemarksPropName)

                SetPropertyValueWhereEmpty(ForBItem, ForBItemPropNamePrefix, "Email", EmailCount, "PersonnelContact_Email", 4, RemarksPropName)

                If (SetPropertyValueWhereEmpty(ForBItem, ForBItemPropNamePrefix, "Website", WebsiteCount, "PersonnelContact_Website", 2, RemarksPropName)) Then
                    AppendPropertyValue(ForBItem, ForBItemPropNamePrefix & "Remarks", ForBItemPropNamePrefix & "Website2", "")
                Else
                    AppendPropertyValue(ForBItem, ForBItemPropNamePrefix & "Remarks", ForBItemPropNamePrefix & "Website2", vbNewLine & vbNewLine & "Website: ")
                End If

            ' For personnel info, company values fill empty personal slots. State, Department and
            ' Function take the company value only where they are empty.
            Case InfoType.Personnel
                SetPropertyValue(ForBItem, ForBItemPropNamePrefix & "State", "PersonnelContact_Company_State")
                SetPropertyValue(ForBItem, ForBItemPropNamePrefix & "Department", "PersonnelContact_Company_Department")
                SetPropertyValue(ForBItem, ForBItemPropNamePrefix & "Function", "PersonnelContact_Company_Function")

                SetPropertyValueWhereEmpty(ForBItem, ForBItemPropNamePrefix, "Phone", PhoneCount, "PersonnelContact_Company_Phone", 4, RemarksPropName)
                SetPropertyValueWhereEmpty(ForBItem, ForBItemPropNamePrefix, "Fax", FaxCount, "PersonnelContact_Company_Fax", 2, RemarksPropName)
                SetPropertyValueWhereEmpty(ForBItem, ForBItemPropNamePrefix, "Mobile", MobileCount, "PersonnelContact_Company_Mobile", 2, RemarksPropName)
                SetPropertyValueWhereEmpty(ForBItem, ForBItemPropNamePrefix, "Pager", PagerCount, "PersonnelContact_Company_Pager", 2, RemarksPropName)
                SetPropertyValueWhereEmpty(ForBItem, ForBItemPropNamePrefix, "Email", EmailCount, "PersonnelContact_Company_Email", 4, RemarksPropName)
                If (SetPropertyValueWhereEmpty(ForBItem, ForBItemPropNamePrefix, "Website", WebsiteCount, "PersonnelContact_Company_Website", 2, RemarksPropName)) Then
                    AppendPropertyValue(ForBItem, ForBItemPropNamePrefix & "Remarks", ForBItemPropNamePrefix & "Website2", "")
                Else
                    AppendPropertyValue(ForBItem, ForBItemPropNamePrefix & "Remarks", ForBItemPropNamePrefix & "Website2", vbNewLine & vbNewLine & "Website: ")
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Places the non-empty source values PropName1 to PropNameCount into empty target slots in
    ''' order, and collects values that do not fit for the LeftOversPropName property. Returns True
    ''' only when leftovers were written; otherwise it ends without a Return and yields False.
    ''' </summary>
    Private Function SetPropertyValueWhereEmpty(ByVal ForBItem As BusinessItem, ByVal ForBItemPropNamePrefix As String, ByVal ForBItemPropNamePostfix As String, ByVal ForBItemPropNameCount As Integer, ByVal PropName As String, ByVal PropNameCount As Integer, Optional ByVal LeftOversPropName As String = "") As Boolean
        Dim LeftOvers As String = ""
        ' Differential is the first target slot still worth trying. It only moves forward, so
        ' values keep their order and a filled slot is not searched again.
        Dim Differential As Integer = 1
        For i As Integer = 1 To PropNameCount
            If (Properties.Exists(PropName & i)) Then
                Dim Value As String = CStr(Properties(PropName & i).Value)
                If (Value <> "") Then
                    Dim used As Boolean = True
                    ' Example: target Phone1 and Phone2 are filled, and the sources are "a", "b",
                    ' "c". "a" goes to Phone3 and "b" to Phone4, which moves Differential to 5.
                    ' For "c" the loop from 5 to 4 does not run, so "c" becomes a leftover.
                    For j As Integer = Differential To ForBItemPropNameCount
                        If (SetPropertyValue(ForBItem, ForBItemPropNamePrefix & ForBItemPropNamePostfix & j, PropName & i)) Then
                            Differential = j + 1
                            used = False
                            Exit For
                        End If
                    Next
                    ' used is True when no slot took the value. Differential then jumps past the
                    ' last slot, so every later value also becomes a leftover without a search.
                    If (used) Then
                        Differential = ForBItemPropNameCount + 1
                        LeftOvers &= vbNewLine & Value
                    End If
                End If
            End If
        Next

        ' Leftovers are appended under a heading, e.g. a blank line, then "Phone: ", then each
        ' value on its own line. They are dropped if there is no leftover property name or the
        ' target lacks that property.
        If (LeftOvers <> "" AndAlso LeftOversPropName <> "" AndAlso ForBItem.Properties.Exists(LeftOversPropName)) Then
            Dim StrValue As String = CStr(ForBItem.Properties(LeftOversPropName).Value)
            If (ForBItemPropNamePostfix = "NoMobileNumbers") Then
                ForBItemPropNamePostfix = "Mobile"
            ElseIf (ForBItemPropNamePostfix = "NoPagerNumbers") Then
                ForBItemPropNamePostfix = "Pager"
            End If
            StrValue += vbNewLine & vbNewLine & ForBItemPropNamePostfix & ": " & LeftOvers
            ForBItem.Properties(LeftOversPropName).Value = StrValue
            Return True
        End If

    End Function

    ''' <summary>
    ''' Writes only into an existing, empty target, so values copied earlier are never overwritten.
    ''' Returns True when written, otherwise the default False.
    ''' </summary>
    Private Function SetPropertyValue(ByVal ForBItem As BusinessItem, ByVal ForBItemPropName As String, ByVal PropName As String) As Boolean
        If (ForBItem.Properties.Exists(ForBItemPropName) AndAlso CStr(ForBItem.Properties(ForBItemPropName).Value) = "") Then
            ForBItem.Properties(ForBItemPropName).Value = Properties(PropName).Value
            Return True
        End If
    End Function

    ''' <summary>
    ''' Appends the target's own PropName value to ForBItemPropName after TextPrefix and a line
    ''' break, but only when that value is non-empty. No Return is set, so the result is always
    ''' False.
    ''' </summary>
    Private Function AppendPropertyValue(ByVal ForBItem As BusinessItem, ByVal ForBItemPropName As String, ByVal PropName As String, ByVal TextPrefix As String) As Boolean
        If (ForBItem.Properties.Exists(PropName) AndAlso CStr(ForBItem.Properties(PropName).Value) <> "") Then
            ForBItem.Properties(ForBItemPropName).Value = CStr(ForBItem.Properties(ForBItemPropName).Value) & TextPrefix & vbNewLine & CStr(ForBItem.Properties(PropName).Value)
        End If
    End Function

#End Region

#End Region

#End Region

#Region "Enumerators"

    ''' <summary>
    ''' Selects which source properties feed a conversion: the PersonnelContact_Company_* fields or
    ''' the other PersonnelContact_* fields.
    ''' </summary>
    Private Enum InfoType
        Company
        Personnel
    End Enum

#End Region

End Class
End Namespace
