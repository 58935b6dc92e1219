Imports Nortavex
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Global
Imports Nortavex.Mailing
Imports System.Globalization
Imports Nortavex.Connectivity
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Business.Common
Imports Nortavex.Business
Imports Nortavex.Business.Common.PostType
Imports Nortavex.Common.Payments
Imports Nortavex.Business.FinancialMessages
Imports Nortavex.Accounts.Search
Imports Nortavex.Business.Payments
Imports Nortavex.Business.Common.Purchase.Accounting
Imports Nortavex.Connectivity.Google

Partial Public Class BusinessSuiteBase
    Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

#Region " MailingAddress and Salutation functions "

    ''' <summary>
    ''' Returns the mailing address for this item.
    ''' </summary>
    ''' <returns>Returns the mailing address for this item, seperating the lines with carriage returns.</returns>
    ''' <remarks>
    ''' This function only works, when there is an account-property on this
    ''' businessobject. If this is not the case, use the GetMailingAddress-functions instead and
    ''' supply all ids or the <see cref="MailingAddressInfo"/>-object directly.
    ''' </remarks>
    Public Overridable Function GetMailingAddress() As String
        Dim AccountID As BusinessObjects.BusinessProperty = MyBase.FindProperty("_Account_ID")
        ' With no account property, or an account ID of 0, the result is an empty string.
        If AccountID Is Nothing OrElse CLng(AccountID.Value) = 0 Then
            Return ""
        End If
        Dim ContactID As Int64 = 0
        ' An exactly named AccountContact_ID property takes precedence over the FindProperty
        ' lookup.
        If MyBase.Properties.Exists("AccountContact_ID") Then
            ContactID = CLng(MyBase.Properties("AccountContact_ID").Value)
        Else
            Dim cID As BusinessObjects.BusinessProperty = MyBase.FindProperty("_AccountContact_ID")
            If Not cID Is Nothing Then ContactID = CLng(cID.Value)
        End If
        Dim CompanySiteID As Int64 = 0
        Dim CSI As BusinessObjects.BusinessProperty = MyBase.FindProperty("_CompanySite_ID")
        If Not CSI Is Nothing Then CompanySiteID = CLng(CSI.Value)

        ' This goes through the overload that compares the address country with the company site
        ' country. A CompanySiteID of 0 falls back to the user's site.
        Return Me.GetMailingAddress(CLng(AccountID.Value), ContactID, CompanySiteID)
    End Function

    ''' <summary>
    ''' Returns the mailing address for this item, always including the country.
    ''' </summary>
    ''' <param name="AccountID">Adress ID</param>
    ''' <param name="ContactID">Contact of adress ID of 0 for default</param>
    ''' <returns>Returns the mailing address for this item, seperating the lines with carriage returns.</returns>
    Public Overridable Function GetMailingAddress(ByVal AccountID As Int64, ByVal ContactID As Int64) As String
        ' Passing False here means the country is always included, whatever the company site.
        Return Me.GetMailingAddressInner(AccountID, ContactID, 0, False)
    End Function

    ''' <summary>
    ''' Returns the mailing address for this item with specific company site.
    ''' </summary>
    ''' <param name="AccountID">Adress ID</param>
    ''' <param name="ContactID">Contact of adress ID of 0 for default</param>
    ''' <param name="CompanySiteID">Company site ID of adress</param>
    ''' <returns>Returns the mailing address for this item, seperating the lines with carriage returns.</returns>
    ''' <remarks>
    ''' <para>
    ''' The country name is appended to the bottom address-line, when the country of the address differs from
    ''' the country of the <paramref name="CompanySiteID"/>-companysite or, if none is given, of the companysite
    ''' the user currently works for.
    ''' </para>
    ''' </remarks>
    Public Overridable Function GetMailingAddress(ByVal AccountID As Int64, ByVal ContactID As Int64, ByVal CompanySiteID As Int64) As String
        Return Me.GetMailingAddressInner(AccountID, ContactID, CompanySiteID, True)
    End Function

    ''' <summary>
    ''' Returns the mailing address for this item.
    ''' </summary>
    ''' <param name="Portal">Portal instance</param>
    ''' <param name="AccountID">Adress ID</param>
    ''' <param name="ContactID">Contact of adress ID of 0 for default</param>
    ''' <param name="CompanySiteID">Company site ID of adress</param>
    ''' <returns>Returns the mailing address for this item, seperating the lines with carriage returns.</returns>
    ''' <remarks>
    ''' <para>
    ''' If no company site is specified, then the name is compared to the company site specified for the current user.
    ''' When the userobject does not have one aswell, then the name is compared to the default country-item.
    ''' </para>
    ''' </remarks>
    Public Shared Function GetMailingAddress(ByVal Portal As Portal, ByVal AccountID As Int64, ByVal ContactID As Int64, ByVal CompanySiteID As Int64) As String
        Return GetMailingAddressInner(Portal, AccountID, ContactID, CompanySiteID, True)
    End Function

    ''' <summary>
    ''' This query must list the same columns as the shared overload and the table built in
    ''' GetMailingAddress(Info), because all three feed the same formatter.
    ''' </summary>
    Private Function GetMailingAddressInner(ByVal AccountID As Int64, ByVal ContactID As Int64, ByVal CompanySiteID As Int64, ByVal CheckAppendCountry As Boolean) As String
        If AccountID = 0 Then Return ""
        Dim sql As String = "SELECT Account_Salutation, Account_Title, Account_FirstName, Account_MiddleName, Account_LastName, Account_AddressLine1, Account_AddressLine2, Account_Street, Account_HouseNumber, Account_POBox, Account_PostalCode, Account_City, Account_Country_Dimension_ID, Account_Language_Dimension_ID"
        sql &= ", Account_POBox_PostalCode, Account_POBox_City, Account_IsIndividualAccount "
        ' The contact columns are selected only when ContactID <> 0. The formatter reads them only
        ' under the same condition, so both checks must stay in step.
        If ContactID <> 0 Then
            sql &= ", AccountContact_Salutation, AccountContact_Title, AccountContact_FirstName, AccountContact_MiddleName, AccountContact_LastName, AccountContact_Language_Dimension_ID"
        End If
        sql &= " FROM terpAccounts"
        If ContactID <> 0 Then
            ' The LEFT OUTER JOIN keeps the account row even when the contact ID does not belong
            ' to this account. In that case the contact fields come back empty.
            sql &= " LEFT OUTER JOIN terpAccountsContacts ON Account_ID = AccountContact_Account_ID"
            sql &= " AND AccountContact_ID = " & ContactID
        End If
        sql &= " WHERE Account_ID = " & AccountID
        Dim tb As Tools.Table = MyBase.GetTable(sql)

        Return GetMailingAddressInner(Me.Portal, tb, ContactID, CompanySiteID, CheckAppendCountry)

    End Function

    Private Shared Function GetMailingAddressInner(ByVal Portal As Portal, ByVal AccountID As Int64, ByVal ContactID As Int64, ByVal CompanySiteID As Int64, ByVal CheckAppendCountry As Boolean) As String
        If AccountID = 0 Then Return ""
        Dim sql As String = "SELECT Account_Salutation, Account_Title, Account_FirstName, Account_MiddleName, Account_LastName, Account_AddressLine1, Account_AddressLine2, Account_Street, Account_HouseNumber, Account_POBox, Account_PostalCode, Account_City, Account_Country_Dimension_ID, Account_Language_Dimension_ID"
        sql &= ", Account_POBox_PostalCode, Account_POBox_City, Account_IsIndividualAccount "
        If ContactID <> 0 Then
            sql &= ", AccountContact_Salutation, AccountContact_Title, AccountContact_FirstName, AccountContact_MiddleName, AccountContact_LastName, AccountContact_Language_Dimension_ID"
        End If
        sql &= " FROM terpAccounts"
        If ContactID <> 0 Then
            sql &= " LEFT OUTER JOIN terpAccountsContacts ON Account_ID = AccountContact_Account_ID"
            sql &= " AND AccountContact_ID = " & ContactID
        End If
        sql &= " WHERE Account_ID = " & AccountID
        Dim tb As Tools.Table = Portal.GetTable(sql)

        Return GetMailingAddressInner(Portal, tb, ContactID, CompanySiteID, CheckAppendCountry)

    End Function

    Public Shared Function GetMailingAddress(ByVal Info As MailingAddressInfo) As String
        ' This builds a one-row table with the same column names as the database query, so the
        ' shared formatter can read row 0 without knowing where the data came from.
        Dim tb As New Tools.Table
        tb.Rows.Add(1)
        tb.Columns.Add("Account_Salutation", DataTypeEnum.tString)
        tb.Columns.Add("Account_Title", DataTypeEnum.tString)
        tb.Columns.Add("Account_FirstName", DataTypeEnum.tString)
        tb.Columns.Add("Account_MiddleName", DataTypeEnum.tString)
        tb.Columns.Add("Account_LastName", DataTypeEnum.tString)
        tb.Columns.Add("Account_AddressLine1", DataTypeEnum.tString)
        tb.Columns.Add("Account_AddressLine2", DataTypeEnum.tString)
        tb.Columns.Add("Account_Street", DataTypeEnum.tString)
        tb.Columns.Add("Account_HouseNumber", DataTypeEnum.tString)
        tb.Columns.Add("Account_POBox", DataTypeEnum.tString)
        tb.Columns.Add("Account_PostalCode", DataTypeEnum.tString)
        tb.Columns.Add("Account_City", DataTypeEnum.tString)
        tb.Columns.Add("Account_Country_Dimension_ID", DataTypeEnum.tLong)
        tb.Columns.Add("Account_Language_Dimension_ID", DataTypeEnum.tLong)
        tb.Columns.Add("Account_POBox_PostalCode", DataTypeEnum.tString)
        tb.Columns.Add("Account_POBox_City", DataTypeEnum.tString)
        tb.Columns.Add("Account_IsIndividualAccount", DataTypeEnum.tBoolean)
        tb.Columns.Add("AccountContact_Salutation", DataTypeEnum.tString)
        tb.Columns.Add("AccountContact_Title", DataTypeEnum.tString)
        tb.Columns.Add("AccountContact_FirstName", DataTypeEnum.tString)
        tb.Columns.Add("AccountContact_MiddleName", DataTypeEnum.tString)
        tb.Columns.Add("AccountContact_LastName", DataTypeEnum.tString)
        tb.Columns.Add("AccountContact_Language_Dimension_ID", DataTypeEnum.tLong)


        tb.SetValue(0, "Account_Salutation", Info.Salutation)
        tb.SetValue(0, "Account_Title", Info.Title)
        tb.SetValue(0, "Account_FirstName", Info.FirstName)
        tb.SetValue(0, "Account_MiddleName", Info.MiddleName)
        tb.SetValue(0, "Account_LastName", Info.LastName)
        tb.SetValue(0, "Account_AddressLine1", Info.AddressLine1)
        tb.SetValue(0, "Account_AddressLine2", Info.AddressLine2)
        tb.SetValue(0, "Account_Street", Info.Street)
        tb.SetValue(0, "Account_HouseNumber", Info.HouseNumber)
        tb.SetValue(0, "Account_POBox", Info.POBox)
        tb.SetValue(0, "Account_PostalCode", Info.PostalCode)
        tb.SetValue(0, "Account_City", Info.City)
        tb.SetValue(0, "Account_Country_Dimension_ID", Info.CountryID)
        tb.SetValue(0, "Account_Language_Dimension_ID", Info.LanguageID)
        tb.SetValue(0, "Account_POBox_PostalCode", Info.POBox_PostalCode)
        tb.SetValue(0, "Account_POBox_City", Info.POBox_City)
        tb.SetValue(0, "Account_IsIndividualAccount", Info.IsIndividualAccount)

        tb.SetValue(0, "AccountContact_Salutation", Info.ContactSalutation)
        tb.SetValue(0, "AccountContact_Title", Info.ContactTitle)
        tb.SetValue(0, "AccountContact_FirstName", Info.ContactFirstName)
        tb.SetValue(0, "AccountContact_MiddleName", Info.ContactMiddleName)
        tb.SetValue(0, "AccountContact_LastName", Info.ContactLastName)
        tb.SetValue(0, "AccountContact_Language_Dimension_ID", Info.ContactLanguageID)

        Dim ContactID As Int64 = 0
        If Info.HasContact Then
            ' Any nonzero value will do here. The shared formatter only checks ContactID <> 0 to
            ' decide whether to read the contact columns, which this table already holds.
            ContactID = 10
        End If

        ' Passing False for CheckAppendCountry means the country line is always added.
        ' Info.CompanySiteID is therefore never compared with the address country on this path.
        Return GetMailingAddressInner(OblaTec.BW2Browser.Portal.CurrentInstance, tb, ContactID, Info.CompanySiteID, False)
    End Function

    Private Shared Function GetMailingAddressInner(ByVal Portal As Portal, ByVal tb As Tools.Table, ByVal ContactID As Int64, ByVal CompanySiteID As Int64, ByVal CheckAppendCountry As Boolean) As String

        Dim Recipient As New PostalRecipient
        With Recipient
            ' For individual accounts the name comes from the account itself. For company
            ' accounts, Account_LastName holds the company name, and a person's name is added only
            ' when a contact was requested.
            If tb.GetValueAsBoolean(0, "Account_IsIndividualAccount") Then
                .Salutation = tb.GetValueAsString(0, "Account_Salutation")
                .Title = tb.GetValueAsString(0, "Account_Title")
                .FirstName = tb.GetValueAsString(0, "Account_FirstName")
                .MiddleName = tb.GetValueAsString(0, "Account_MiddleName")
                .LastName = tb.GetValueAsString(0, "Account_LastName")
            Else
                .Company = tb.GetValueAsString(0, "Account_LastName")
                If ContactID <> 0 Then
                    .Salutation = tb.GetValueAsString(0, "AccountContact_Salutation")
                    .Title = tb.GetValueAsString(0, "AccountContact_Title")
                    .FirstName = tb.GetValueAsString(0, "AccountContact_FirstName")
                    .MiddleName = tb.GetValueAsString(0, "AccountContact_MiddleName")
                    .LastName = tb.GetValueAsString(0, "AccountContact_LastName")
                End If
            End If
            .AddressLine1 = tb.GetValueAsString(0, "Account_AddressLine1")
            .AddressLine2 = tb.GetValueAsString(0, "Account_AddressLine2")
        End With

        Dim prop As Int64 = CLng(tb.GetValue(0, "Account_Country_Dimension_ID"))

        Dim CountryCode As String = Portal.Cache.GetItemText(prop, "[{Dimension_Code}]")

        Dim AppendCountry As Boolean = False

        If CheckAppendCountry Then
            ' The reference country is resolved in this order: the explicit company site, then the
            ' current user's company site, then the default country item.
            Dim CompanySite As Long = 0
            If CompanySiteID <> 0 Then
                CompanySite = Portal.Cache.GetItemID(CompanySiteID, "[{CompanySite_Country_Dimension_ID}]")
            Else
                Dim uCSI As Int64 = CLng(Portal.User.GetPropertyValue("Personnel_CompanySite_ID"))
                If uCSI <> 0 Then CompanySite = Portal.Cache.GetItemID(uCSI, "[{CompanySite_Country_Dimension_ID}]")
            End If
            If CompanySite = 0 Then
                CompanySite = OblaTec.BW2Browser.Portal.CurrentInstance.ItemDefaultValues.GetItemDefaultValue(Nortavex.Business.Constants.Common.Objects.Country.Guid)
            End If
            ' This compares dimension IDs, not country codes. The country is left off only when
            ' the address country matches the resolved company site country.
            If prop <> CompanySite Then AppendCountry = True
        Else
            AppendCountry = True
        End If


        ' Country stays Nothing when AppendCountry is False. The formatter gets the same flag, so
        ' it knows the name was not filled in.
        Dim Country As String
        If AppendCountry Then
            ' The country name is looked up in a language chosen by the address's country code.
            ' Codes not listed here keep the value 1.
            Dim lng As Int64 = 1
            Select Case CountryCode
                Case "DE" : lng = 2 'German
                Case "AT" : lng = 2 'German
                Case "LI" : lng = 2 'German
                Case "FR" : lng = 3 'French
                Case "IT" : lng = 5 'Italian
            End Select
            Country = Portal.Cache.GetItemText(CInt(lng), prop, "Medium")
            ' Upper-casing with the invariant culture keeps the result independent of the thread
            ' culture, for example the Turkish dotted and dotless i.
            If Country <> "" Then Country = Country.ToUpper(CultureInfo.InvariantCulture)
        End If

        Dim PostalAddress As New PostalAddress
        With PostalAddress
            .Street = tb.GetValueAsString(0, "Account_Street")
            .HouseNumber = tb.GetValueAsString(0, "Account_HouseNumber")
            .City = tb.GetValueAsString(0, "Account_City")
            .PostalCode = tb.GetValueAsString(0, "Account_PostalCode")
            .POBox = tb.GetValueAsString(0, "Account_POBox")
            .POBoxPostalCode = tb.GetValueAsString(0, "Account_POBox_PostalCode")
            .POBoxCity = tb.GetValueAsString(0, "Account_POBox_City")
            .CountryName = Country
            .CountryCode = CountryCode
            .Recipient = Recipient
        End With

        Dim formatter = Nortavex.ContainerFactory.GetItem(Of IPostalAddressFormatter)()
        ' The formatted address always ends with one extra CrLf.
        Dim MailingAddress As String = formatter.Format(PostalAddress, AppendCountry) + vbCrLf
        Return MailingAddress
    End Function
    ''' <summary>
    ''' Returns the letter salutation for the given account or contact.
    ''' </summary>
    ''' <returns>Returns the letter salutation for this item, where every line is seperated by a carriage return.</returns>
    Public Overridable Overloads Function GetLetterSalutation(ByVal AccountID As Int64, ByVal ContactID As Int64, ByVal GetPersonnel As Boolean, ByVal SalutationType As SalutationType, Optional ByVal LanguageID As Int64 = 0) As String
        ' A nonzero contact ID wins over the account. Only the contact ID is passed on, not the
        ' account ID.
        If AccountID = 0 Then
            Return String.Empty
        ElseIf ContactID = 0 Then
            Return Me.GetLetterSalutation(AccountID, GetPersonnel, SalutationType, LanguageID)
        Else
            Return Me.GetLetterSalutation(ContactID, GetPersonnel, SalutationType, LanguageID)
        End If
    End Function
    ''' <summary>
    ''' Returns the letter salutation for the given ID.
    ''' </summary>
    ''' <returns>Returns the letter salutation for this item, where every line is seperated by a carriage return.</returns>
    Public Overridable Overloads Function GetLetterSalutation(ByVal ID As Int64, ByVal GetPersonnel As Boolean, ByVal SalutationType As SalutationType, Optional ByVal LanguageID As Int64 = 0) As String
        Return ContainerFactory.GetItem(Of ISalutationService).TryGetSalutation(ID, SalutationType, GetPersonnel, Portal.ConvertLanguageIdToLanguageNumber(LanguageID))
    End Function
    ''' <summary>
    ''' Returns the letter salutation for this item.
    ''' </summary>
    ''' <returns>Returns the letter salutation for this item, where every line is seperated by a carriage return.</returns>
    ''' <remarks>
    ''' This function only works, when there is an account-, contact- or employee- property on this
    ''' businessobject. If this is not the case, use the GetLetterSalutation-functions instead and supply all ids 
    ''' or the <see cref="MailingAddressInfo"/>-object directly.
    ''' </remarks>
    Public Overridable Overloads Function GetLetterSalutation(ByVal GetPersonnel As Boolean, ByVal SalutationType As SalutationType, Optional ByVal LanguageID As Int64 = 0) As String
        Dim PersonnelID As Int64 = 0
        Dim EmployeeID As Int64 = 0

        Dim PersonnelContact As BusinessObjects.BusinessProperty = MyBase.FindProperty("_PersonnelContact_ID")
        If Not PersonnelContact Is Nothing Then
            PersonnelID = CLng(PersonnelContact.Value)
        End If

        Dim propEmployeeID As BusinessObjects.BusinessProperty = MyBase.FindProperty("_Employee_ID")
        If propEmployeeID Is Nothing Then
            ' With no _Employee_ID property, the first property ending in "_Personnel_ID" is used.
            ' Names containing "assignedto" or "assignedfrom" (case-insensitive) are skipped;
            ' InStr returns 0 when the text is absent.
            Dim list As String() = MyBase.Properties.GetNames
            For i As Int32 = 0 To list.Length - 1
                If list(i).EndsWith("_Personnel_ID") Then
                    'E-Mails have a From as "Employee"
                    propEmployeeID = MyBase.Properties(list(i))
                    If InStr(propEmployeeID.Name, "assignedto", CompareMethod.Text) <= 0 AndAlso InStr(propEmployeeID.Name, "assignedfrom", CompareMethod.Text) <= 0 Then
                        EmployeeID = CLng(propEmployeeID.Value)
                        Exit For
                    End If
                End If
            Next
        Else
            EmployeeID = CLng(propEmployeeID.Value)
        End If

        Dim Account As BusinessObjects.BusinessProperty = MyBase.FindProperty("_Account_ID")

        ' An empty string is returned only when there is no account, no personnel contact and no
        ' employee.
        If Account Is Nothing OrElse CLng(Account.Value) = 0 Then
            If PersonnelID = 0 AndAlso EmployeeID = 0 Then
                Return ""
            End If
        End If

        Dim ContactID As Int64 = 0
        If MyBase.Properties.Exists("AccountContact_ID") Then
            ContactID = CLng(MyBase.Properties("AccountContact_ID").Value)
        Else
            Dim cID As BusinessObjects.BusinessProperty = MyBase.FindProperty("_AccountContact_ID")
            If Not cID Is Nothing Then ContactID = CLng(cID.Value)
        End If

        ' The salutation source has a fixed priority: account contact, then personnel contact,
        ' then employee, and only then the account itself.
        If ContactID = 0 Then
            If PersonnelID = 0 Then
                If EmployeeID <> 0 Then
                    Return Me.GetLetterSalutation(EmployeeID, GetPersonnel, SalutationType, LanguageID)
                End If
            Else
                Return Me.GetLetterSalutation(PersonnelID, GetPersonnel, SalutationType, LanguageID)
            End If
        End If

        Return Me.GetLetterSalutation(CLng(Account.Value), ContactID, GetPersonnel, SalutationType, LanguageID)

    End Function

#End Region

#Region " Letter Signature "

    Public Overridable Overloads Function GetLetterSignature(ByVal PersonnelID As Int64, ByVal OnlyName As Boolean) As String
        Dim Signature As String = ""
        If PersonnelID <> 0 Then
            Dim sql As String

            sql = "SELECT Personnel_Title, Personnel_Function, Personnel_FirstName, Personnel_MiddleName, Personnel_LastName"
            sql &= " FROM terpPersonnels"
            sql &= " WHERE Personnel_ID = " & PersonnelID
            Dim tb As Tools.Table = MyBase.GetTable(sql)

            ' The nested Trim calls stop an empty first or middle name from leaving stray spaces.
            ' For example, title "", first "F", middle "", last "L" gives "F L".
            Signature = Trim(Trim(CStr(tb.GetValue(0, "Personnel_Title")) & " " & Trim(CStr(tb.GetValue(0, "Personnel_FirstName")) & " " & CStr(tb.GetValue(0, "Personnel_MiddleName"))) & " " & CStr(tb.GetValue(0, "Personnel_LastName")))) & vbCrLf
            If Not OnlyName Then
                Dim PersonnelFunction As String = Trim(CStr(tb.GetValue(0, "Personnel_Function")))
                If PersonnelFunction <> "" Then
                    Signature &= PersonnelFunction & vbCrLf
                End If
            End If
            ' Each Replace halves a run of CrLfs, so a run of n becomes ceil(n/2). Three passes
            ' reduce runs of up to 8 to a single line break, for example 4 -> 2 -> 1 -> 1.
            Signature = Replace(Signature, vbCrLf & vbCrLf, vbCrLf)
            Signature = Replace(Signature, vbCrLf & vbCrLf, vbCrLf)
            Signature = Replace(Signature, vbCrLf & vbCrLf, vbCrLf)
        End If
        Return Signature
    End Function
    ''' <summary>
    ''' Returns the letter signature for the given personnel.
    ''' </summary>
    ''' <returns>Returns the lettersignature for this item, where every line is seperated by a carriage return. </returns>
    Public Overridable Overloads Function GetLetterSignature(ByVal PersonnelID As Int64) As String
        Return GetLetterSignature(PersonnelID, False)
    End Function

#End Region

#Region " Phone/Fax number "
    ''' <summary>
    ''' The number is read from columns named TablePrefix &amp; PropPrefix &amp; 1, 2, 3 and so on,
    ''' and the first non-blank one wins. If all are blank, the linked company site's number is
    ''' used, otherwise the linked account's.
    ''' </summary>
    Protected Overridable Function GetPhoneFaxNumber(ByVal ID As Int64, ByVal TablePrefix As String, ByVal PropPrefix As String) As String
        Dim Number As String = ""

        If ID <> 0 Then
            'Step 1: Get all available propertycodes too all propertysets
            '       available for this object from the databasecache
            Dim BOID As Int64 = Portal.Cache.GetItemBOID(ID)
            Dim codes() As String = Portal.ConfigurationInfo.BusinessObjectInfos.Item(BOID).GetPropertyNames
            Dim sql As String = ""
            For i As Int32 = 0 To codes.GetUpperBound(0)
                Dim Code As String = codes(i)
                ' Only property codes of this object's own table are selected: number columns plus
                ' the CompanySite_ID and Account_ID link columns needed for the fallback.
                If Code.StartsWith(TablePrefix, StringComparison.InvariantCultureIgnoreCase) Then
                    If InStr(Code, "_" & PropPrefix, CompareMethod.Text) > 0 Then
                        If sql <> "" Then sql &= ","
                        sql &= Code
                    ElseIf InStr(Code, "_CompanySite_ID", CompareMethod.Text) > 0 Then
                        If sql <> "" Then sql &= ","
                        sql &= Code
                    ElseIf InStr(Code, "_Account_ID", CompareMethod.Text) > 0 Then
                        If sql <> "" Then sql &= ","
                        sql &= Code
                    End If
                End If
            Next
            sql = "SELECT " & sql
            sql &= " FROM " & Portal.ConfigurationInfo.GetTableFromPrefix(TablePrefix)
            ' TablePrefix is expected to end with an underscore. For example, "CompanySite_" &
            ' "ID" gives the key column CompanySite_ID.
            sql &= " WHERE " & TablePrefix & "ID = " & ID

            Dim tb As Tools.Table = MyBase.GetTable(sql)

            Dim index As Int32 = 1
            While tb.Columns.Exists(TablePrefix & PropPrefix & index)
                Number = Trim(CStr(tb.GetValue(0, TablePrefix & PropPrefix & index)))
                If Number <> "" Then Exit While
                index = index + 1
            End While
            If Number = "" Then
                ' When the record has a company site column, that fallback is the only one tried,
                ' even if it yields an empty number. The account is consulted only when no company
                ' site column exists.
                If tb.Columns.Exists(TablePrefix & "CompanySite_ID") Then
                    If PropPrefix = "Fax" Then
                        ' The fallback calls back into GetFaxNumber or GetPhoneNumber with the
                        ' linked table's prefix. A linked ID of 0 ends the chain with an empty
                        ' string.
                        Number = GetFaxNumber(CLng(tb.GetValue(0, TablePrefix & "CompanySite_ID")), "CompanySite_")
                    Else
                        Number = GetPhoneNumber(CLng(tb.GetValue(0, TablePrefix & "CompanySite_ID")), "CompanySite_")
                    End If
                ElseIf tb.Columns.Exists(TablePrefix & "Account_ID") Then
                    If PropPrefix = "Fax" Then
                        Number = GetFaxNumber(CLng(tb.GetValue(0, TablePrefix & "Account_ID")), "Account_")
                    Else
                        Number = GetPhoneNumber(CLng(tb.GetValue(0, TablePrefix & "Account_ID")), "Account_")
                    End If
                End If
            End If
            ' Only one pass is made here, so a run of n CrLfs becomes ceil(n/2).
            Number = Replace(Number, vbCrLf & vbCrLf, vbCrLf)
        End If

        Return Number
    End Function
    ''' <summary>
    ''' Retrieves a phone number.
    ''' </summary>
    ''' <returns>Returns the phone number by given ID or an empty string. </returns>
    Public Overridable Overloads Function GetPhoneNumber(ByVal ID As Int64, ByVal TablePrefix As String) As String
        Return GetPhoneFaxNumber(ID, TablePrefix, "Phone")
    End Function
    ''' <summary>
    ''' Retrieves the fax number.
    ''' </summary>
    ''' <returns>Returns the fax number by given ID or an empty string. </returns>
    Public Overridable Overloads Function GetFaxNumber(ByVal ID As Int64, ByVal TablePrefix As String) As String
        Return GetPhoneFaxNumber(ID, TablePrefix, "Fax")
    End Function

#End Region

    ''' <summary>
    ''' Decrypt a password.
    ''' </summary>
    ''' <param name="nameEncrypted">Field name crypted value, full qualified.</param>
    ''' <param name="nameSalt">Field name of salt, full qualified.</param>
    ''' <param name="forced">Must be Forced=True for custom code.</param>
    ''' <returns>Decrypted password in String.</returns>
    Public Function DecryptPasswordProperty(ByVal nameEncrypted As String, ByVal nameSalt As String, Optional forced As Boolean = False) As String
        ' Decryption runs only for admins or API users, unless the caller passes forced = True.
        ' Everyone else gets a BW2SecurityException.
        If Portal.User.IsAdmin OrElse Portal.User.IsAPIUser OrElse forced Then
            Dim Password As String = ""
            Password = CStr(MyBase.Properties(nameEncrypted).Value)
            ' The salt property must hold a value that converts to Int32.
            Dim salt = CInt(MyBase.Properties(nameSalt).Value)
            ' An empty stored value is returned as "" without calling the decryptor.
            If Password <> "" Then
                Dim provider As New OblaTec.BW2Global.Security.CryptoProvider
                Password = provider.DecryptPassword(Password, salt)
            End If
            Return Password
        Else
            Throw New BW2Global.BW2SecurityException("Not authorized to decrypt passwords.")
        End If
    End Function

#Region " SetItemByCache "

    Public Sub SetItemByCache(ByVal bp As BusinessObjects.BusinessProperty, ByVal value As String)
        Me.SetItemByCache(bp, value, "Medium", False)
    End Sub

    Public Sub SetItemByCache(ByVal bp As BusinessObjects.BusinessProperty, ByVal value As String, ByVal CacheFormat As String)
        Me.SetItemByCache(bp, value, CacheFormat, False)
    End Sub

    Public Sub SetItemByCache(ByVal bp As BusinessObjects.BusinessProperty, ByVal value As String, ByVal CacheFormat As String, ByVal MatchExact As Boolean)
        ' A missing property is ignored, and an empty value clears the property. Any other value
        ' is resolved to an item ID through the browse lookup.
        If bp Is Nothing Then
            Exit Sub
        ElseIf value = "" Then
            bp.Value = Nothing
        Else
            Dim id As Int64 = Me.BrowseValue(bp.BrowseGUID, value, CacheFormat, "", MatchExact)
            bp.Value = id
        End If
    End Sub

#End Region

#Region " Support Cached Objects "
    ''' <summary>
    ''' Returns an ItemID for a specific field and an ID that is currently in Cache
    ''' or needs to be looked up in the database. 
    ''' </summary>
    ''' <param name="id">ItemID of the connection as a Long. </param>
    ''' <param name="field">Field name as a String.</param>
    ''' <returns>Returns an ItemID as a Long. </returns>
    Public Function GetItemIDByCache(ByVal id As Long, ByVal field As String) As Long
        ' The cache is tried first. Any exception from the cache lookup is swallowed, and the
        ' value is then read from the database instead.
        If portal.Cache.IsCached(id) Then
            Try
                Return Portal.Cache.GetItemID(id, field)
            Catch ex As Exception
            End Try
        End If

        ' This strips the "[{...}]" wrapper used in cache format strings. For example,
        ' "[{CompanySite_Country_Dimension_ID}]" becomes "CompanySite_Country_Dimension_ID".
        If field.StartsWith("[{") Then
            field = field.Substring(2)
        End If

        If field.EndsWith("}]") Then
            field = field.Substring(0, field.Length - 2)
        End If

        ' The prefix runs up to and including the first underscore, so the example above gives
        ' "CompanySite_". With no underscore, IndexOf returns -1, and the whole field becomes the
        ' prefix.
        Dim x As Integer = field.IndexOf("_") + 1
        If x <= 0 Then x = field.Length
        Dim prefix As String = field.Substring(0, x)
        Dim tbl As String = Portal.ConfigurationInfo.GetTableFromPrefix(prefix)
        Dim tblInfo As Infos.DatabaseTableInfo = Portal.ConfigurationInfo.GetTableInfo(tbl)

        Return CLng(MyBase.GetSQLValue("SELECT " & field & " FROM " & tbl & " WHERE " & tblInfo.IDColumn & "=" & id))
    End Function    

#End Region

    Private Function GetToolbarItem(ByVal tg As Controls.TreeGrid, ByVal Key As String, ByVal CaptionKey As String, ByVal PictureKey As String) As Tools.MenuItem
        Dim cmd As Tools.MenuItem = Nothing
        ' An existing menu item with this key is reused, so repeated calls do not add duplicate
        ' buttons.
        If DirectCast(tg, Forms.Control).MenuItem.KeyExists(Key) Then
            cmd = DirectCast(tg, Forms.Control).MenuItem(Key)
        Else
            cmd = DirectCast(tg, Forms.Control).MenuItem.Add(Key, CaptionKey, PictureKey, "")
        End If
        Return cmd
    End Function

    Protected ReadOnly Property AdditionalToolbarItems As String()
        <DebuggerStepThrough()>
        Get
            Return m_AddTBItems
        End Get
    End Property

    Friend Shared Function GetAdditionalRelations(ByVal Portal As Portal) As String()
        Dim relations As String() = {}

        Dim listReg As String = Portal.RegistryEntry("6723f9bd-580d-4058-aa43-3bbc753245e8")

        ' An empty registry value gives an empty array, never Nothing.
        If listReg <> "" Then
            relations = TextConverter.SplitList(";" & listReg)
        End If

        Return relations
    End Function

    Protected Sub AddAdditionalToolbarItems(ByVal treeGrid As Controls.TreeGrid, ByVal BOGUIDs As String(), Optional RenderAsNewToolbar As Boolean = False)
        Try
            ' The list is stored before the controller call, so AdditionalToolbarItems reflects
            ' the request even when the call fails. Failures are silently ignored.
            Me.m_AddTBItems = BOGUIDs
            Me.additionalRelationController.Value.AddAdditionalToolbarItems(treeGrid, BOGUIDs, RenderAsNewToolbar)
        Catch
            'disabled Errorstate
        End Try
    End Sub

    ''' <summary>
    ''' Rows whose document type has no matching image are marked ".unknown". Known types are copied
    ''' only when the target column differs from the source; otherwise they are left as they are.
    ''' </summary>
    Public Shared Sub RefreshDocumentType(ByVal pt As Portal, ByVal t As Tools.Table, ByVal field As String, Optional ByVal targetfield As String = "")
        If targetfield = "" Then
            targetfield = field
        End If
        ' The target column is created as a string column when it does not exist yet.
        If Not t.Columns.Exists(targetfield) Then
            t.Columns.Add(targetfield, DataTypeEnum.tString)
        End If
        For i As Int32 = 0 To t.RowCount - 1
            Dim docType As String = CStr(t.GetValue(i, field))
            If Not pt.Images.Exists(docType) Then
                t.SetValue(i, targetfield, ".unknown")
            ElseIf targetfield <> field Then
                t.SetValue(i, targetfield, docType)
            End If
        Next
    End Sub

End Class
