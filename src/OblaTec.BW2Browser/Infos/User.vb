' Represents one signed-in portal user and answers what the rest of the browser asks about them:
' which roles and per-security-group permissions they hold, which languages they prefer, which
' items they have read, which teams they belong to and which per-user settings apply. UpdateUser
' is the loading entry point. It reads roles, role security settings and the automation flag in
' one script, then calls GetUserProperties, which copies the user item's properties, decodes the
' binary platform settings, sets the language order, parses team IDs and fills the read-items
' cache. The role and permission checks mostly let a trusted automation user through; that flag
' comes from the same load, and ExecuteAsSuperUser raises it only while an action runs. Read and
' unread changes are written to tbw2ItemsReads together with server events, mirrored in the
' in-memory m_ItemReads table, and then passed on to parent items whose properties are flagged for
' refresh.
Imports System.ServiceProcess

Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

Imports OblaTec.BW2Browser.BusinessObject
Imports OblaTec.BW2Browser.BusinessObjects

Imports OblaTec.BW2Browser.Forms
Imports System.Collections.Generic
Imports Nortavex
Imports Nortavex.ObjectModel
Imports OblaTec.BW2Browser.Infos

Namespace Infos

    ''' <summary>
    ''' Implements IntelliSensePropertyProvider so editors can offer the user's properties and the
    ''' placeholder functions as completion entries through OnCollectIntelliSenseItems. Portal
    ''' creates instances through the Friend constructors; the one that takes a user ID loads
    ''' everything at once.
    ''' </summary>
    Public Class User
        Implements IntelliSensePropertyProvider

        ''' <summary>
        ''' Registry entry read by AreUserSettingStoredInDatabase and written as "1" or "0" by the
        ''' Activate and Deactivate methods below; GetSetting uses it to choose between database and
        ''' local settings.
        ''' </summary>
        Private Const UserSettingsInDatabaseRegistryGuid As String = "27a4c273-ab2e-431a-8775-30b4b21b9d89"

#Disable Warning BC42015
        ''' <summary>
        ''' Opens the password dialog for any user ID, not only this user, and makes no role check,
        ''' unlike SetPassword. The item created from the GUID must be a
        ''' SystemSolution.UserChangePassword; otherwise the CType throws InvalidCastException
        ''' before the dialog opens.
        ''' </summary>
        Public Sub ChangePasswordDialog(ByVal UserID As Long)
            Dim n As BusinessItem = m_Portal.CreateItem("8b2eed10-6d30-4a1a-b03d-c1b32523cbf6", False)
            CType(n, SystemSolution.UserChangePassword).SetUserID(UserID)

            n.ShowDialog()
        End Sub
#Enable Warning BC42015

        ''' <summary>
        ''' Delegates to UserChangePassword.UpdatePassword only when IsInRole passes for the role
        ''' GUID below, which a trusted API user also passes. Otherwise the function ends without a
        ''' Return and yields Nothing, so callers must treat Nothing as a refusal.
        ''' </summary>
        <DebuggerStepThrough()>
        Public Function SetPassword(ByVal UserID As String, ByVal dbs As DBScript, Optional ByVal Password As String = Nothing) As String

            If IsInRole("819a0c28-d301-4ba4-a4cd-eb82ff23618a") Then
                Return SystemSolution.UserChangePassword.UpdatePassword(dbs, UserID, Password)
            End If

        End Function

        ''' <summary>
        ''' Raw property values of the user item keyed by property name, byte arrays included, such
        ''' as User_Settings, which m_UserProperties leaves empty. The Hashtable uses its default
        ''' comparer, so GetPropertyValue lookups are case-sensitive, unlike m_UserPropertyNames.
        ''' </summary>
        Private m_PropertyValues As New Hashtable
        ''' <summary>
        ''' Platform settings decoded from User_Settings by ReadPlattformSettings and written back
        ''' by SavePlattformSettings; keys are setting names, with a computer-name prefix for the
        ''' PortalComputer level.
        ''' </summary>
        Private m_Settings As New Hashtable

        ''' <summary>
        ''' Backs IsAPIUser and IsServiceUser. UpdateUser sets it from User_AllowAutomation, and
        ''' ExecuteAsSuperUser raises it for the length of an action and then restores the previous
        ''' value.
        ''' </summary>
        Friend m_TrustedUser As Boolean = False

        ''' <summary>
        ''' Team IDs parsed from the TeamIDs property by FilloutTeamIds, which replaces this
        ''' instance instead of clearing it.
        ''' </summary>
        Private TeamIds As HashSet(Of Long) = New HashSet(Of Long)()

        Friend m_Portal As Portal

        Friend m_Name As String = ""

        Friend m_Password As String = ""
        Friend m_LoginServerName As String = ""
        Friend m_ID As Long = 0
        Friend m_GUID As String = ""
        ''' <summary>
        ''' Language numbers in preference order. Index 0 is the current language and the fallback
        ''' whenever a LanguageNumber of zero or less is passed. The list starts as {1} and is
        ''' reordered or replaced by SetPreferredLanguages.
        ''' </summary>
        Friend m_Languages As Integer() = {1}

        ''' <summary>
        ''' One entry per user item property in enumeration order, plus a TeamIDs entry when the
        ''' item has none; byte and binary properties keep an empty Value.
        ''' </summary>
        Friend m_UserProperties As UserObjectValue() = {}
        ''' <summary>
        ''' Maps lower-cased property names to their index in m_UserProperties. The comparer is
        ''' case-insensitive, so two properties that differ only in case make Dictionary.Add throw
        ''' during GetUserProperties.
        ''' </summary>
        Friend m_UserPropertyNames As IDictionary(Of String, Integer) = New Dictionary(Of System.String, System.Int32)(StringComparer.InvariantCultureIgnoreCase)
        ''' <summary>
        ''' Role GUIDs the user holds, cleared and refilled by UpdateUser.
        ''' </summary>
        Friend m_UserRoles As New UserRoles
        ''' <summary>
        ''' Permissions per role and security group with optional condition text, refilled by
        ''' UpdateUser and evaluated by HasPermissionInternal.
        ''' </summary>
        Friend m_UserRolesSecuritySettings As New UserRoleSecuritySettings

        ''' <summary>
        ''' Creates an empty user bound to the portal, with ID 0, no roles and language list {1};
        ''' nothing is loaded until UpdateUser runs.
        ''' </summary>
        Friend Sub New(ByVal Portal As Portal)
            m_Portal = Portal
        End Sub
        Friend Sub New(ByVal Portal As Portal, ByVal userID As Long)
            m_Portal = Portal
            ' Every exception during loading is swallowed, so a failed load leaves a partly filled
            ' object. m_ID stays 0 if GetItemGUIDbyID throws, and roles or properties can be
            ' missing if UpdateUser throws; the constructor gives the caller no sign of this.
            Try
                m_GUID = m_Portal.GetItemGUIDbyID(userID)
                m_ID = userID

                ' UpdateUser must finish before User_Code is read, because m_PropertyValues is
                ' filled only at its end, in GetUserProperties.
                UpdateUser()
                m_Name = GetPropertyValue("User_Code")
            Catch
            End Try
        End Sub

        Public ReadOnly Property CurrentLanguage() As String
            <DebuggerStepThrough()>
            Get
                ' Two-digit form of the current language number; for example 3 becomes "03".
                Return Format(m_Languages(0), "00")
            End Get
        End Property

        Public ReadOnly Property CurrentLanguageNumber As Integer
            <DebuggerStepThrough()>
            Get
                Return m_Languages(0)
            End Get
        End Property

        Public ReadOnly Property CurrentLanguageCultureCode As String
            <DebuggerStepThrough()>
            Get
                Return GetLanguageCultureCode(m_Languages(0))
            End Get
        End Property

        ''' <summary>
        ''' Resolves a language number to a culture code in two stages. First it scans the cached
        ''' translation items under the GUID below for one whose Translation_Code equals the number
        ''' and returns that item's Translation_CustomVarchar01 text. Only if no item matches does
        ''' the fixed table for 1 to 6 apply, with "en" for any other number.
        ''' </summary>
        Public Function GetLanguageCultureCode(ByVal LanguageNumber As Integer) As String

            ' Zero or a negative number means the current language, so with m_Languages {2,1} a
            ' call with 0 looks up 2.
            If LanguageNumber <= 0 Then LanguageNumber = m_Languages(0)

            Dim langIDs As Long() = m_Portal.Cache.GetCachedIDs("c52769b9-9271-41ca-b004-91271dd505c3")
            For i As Integer = 0 To langIDs.GetUpperBound(0)
                Try
                    ' An item whose code text cannot be converted to Integer throws in CInt; the
                    ' empty Catch skips that item and the scan goes on with the next one.
                    If CInt(m_Portal.Cache.GetItemText(langIDs(i), "[{Translation_Code}]")) = LanguageNumber Then
                        Return m_Portal.Cache.GetItemText(langIDs(i), "[{Translation_CustomVarchar01}]")
                    End If
                Catch
                End Try
            Next

            ' Reached only when no cached item matches; for example 7 with no matching item yields
            ' "en".
            Select Case LanguageNumber
                Case 1
                    Return "en"
                Case 2
                    Return "de"
                Case 3
                    Return "fr"
                Case 4
                    Return "it"
                Case 5
                    Return "es"
                Case 6
                    Return "pt"
                Case Else
                    Return "en"
            End Select

        End Function

        ''' <summary>
        ''' Uses the same scan as GetLanguageCultureCode but returns the item's medium text as the
        ''' display name. There is no fixed table here, so an unmatched number yields an empty
        ''' string.
        ''' </summary>
        Public Function GetLanguageCultureName(ByVal LanguageNumber As Integer) As String

            If LanguageNumber <= 0 Then LanguageNumber = m_Languages(0)

            Dim langIDs As Long() = m_Portal.Cache.GetCachedIDs("c52769b9-9271-41ca-b004-91271dd505c3")
            For i As Integer = 0 To langIDs.GetUpperBound(0)
                Try
                    If CInt(m_Portal.Cache.GetItemText(langIDs(i), "[{Translation_Code}]")) = LanguageNumber Then
                        Return m_Portal.Cache.GetItemTextMedium(langIDs(i))
                    End If
                Catch
                End Try
            Next

            Return ""
        End Function

        ''' <summary>
        ''' CreateSpecificCulture turns a neutral code into a specific culture, for example "de"
        ''' into de-DE; a code from the cached items that .NET does not know makes it throw
        ''' CultureNotFoundException.
        ''' </summary>
        Public Function GetLanguageCulture(ByVal LanguageNumber As Integer) As Globalization.CultureInfo
            Return System.Globalization.CultureInfo.CreateSpecificCulture(GetLanguageCultureCode(LanguageNumber))
        End Function

        ''' <summary>
        ''' Default indexed property, so user(0) returns the first preferred language number.
        ''' </summary>
        Default Public ReadOnly Property Languages(ByVal Index As Integer) As Integer
            <DebuggerStepThrough()>
            Get
                ' An index outside m_Languages throws inside the Try and is swallowed; the getter
                ' then ends without a Return and yields 0, the Integer default, which is not a
                ' language number the rest of the class uses.
                Try
                    Return m_Languages(Index)
                Catch
                End Try
            End Get
        End Property

        Public ReadOnly Property LanguagesCount() As Integer
            <DebuggerStepThrough()>
            Get
                Return m_Languages.Length
            End Get
        End Property

        Public ReadOnly Property PreferredLanguages() As String
            Get
                Dim n As String
                ' Joins the numbers with semicolons in preference order; for example {3,1,2} gives
                ' "3;1;2", the format that SetPreferredLanguages accepts.
                For i As Integer = 0 To m_Languages.GetUpperBound(0)
                    If i > 0 Then
                        n += ";"
                    End If
                    n &= m_Languages(i)
                Next
                Return n
            End Get
        End Property

        ''' <summary>
        ''' Accepts either a single language number, which moves that language to the front, or a
        ''' full semicolon list, which sets the whole order. Returns True only when m_Languages
        ''' changed, and False for an empty string. Entries are converted from text implicitly, so a
        ''' non-numeric entry throws InvalidCastException to the caller.
        ''' </summary>
        Friend Function SetPreferredLanguages(ByVal Value As String) As Boolean
            If Value = "" Then
                Return False
            End If

            Dim bValues As String() = Split(Value, ";")

            ' Wenn nur eins angeschaut wird setzen
            If bValues.Length = 1 Then
                Dim n As Integer = bValues(0)
                Dim idx As Integer = Array.IndexOf(m_Languages, n)
                ' An idx of 0 means the language is already first; that case falls through, and
                ' the function returns False without changing anything.
                If idx > 0 Then
                    ' Array.Copy treats the overlapping source and target as if it copied through
                    ' a temporary buffer, so the languages in front of idx shift one place right.
                    ' Example: {1,2,3} with "3" gives idx 2, the copy makes {1,1,2}, and setting
                    ' index 0 yields {3,1,2}.
                    Array.Copy(m_Languages, 0, m_Languages, 1, idx)
                    m_Languages(0) = n
                    Return True
                ElseIf idx < 0 Then
                    Throw New ArgumentException("Unknown Language")
                End If

            Else
                ' Wenn wirklich geändert, dann alle anschauen...

                If bValues.Length = m_Languages.Length Then
                    ' With a list of the same length, each entry must lie between 1 and the list
                    ' length; otherwise ArgumentException is thrown before anything is written.
                    ' The check covers the range only, so "2;2;1" is accepted. For {1,2,3}, the
                    ' list "2;1;3" passes and sets anychange.
                    Dim anychange As Boolean = False
                    For i As Integer = 0 To bValues.Length - 1
                        anychange = anychange OrElse Not CInt(bValues(i)) = m_Languages(i)
                        If CInt(bValues(i)) < 1 OrElse CInt(bValues(i)) > bValues.Length Then Throw New ArgumentException("Unknown Language")
                    Next

                    ' Exit Function without a Return value yields False, which tells the caller
                    ' the order was already the one requested.
                    If Not anychange Then Exit Function

                    For i As Integer = 0 To bValues.Length - 1
                        m_Languages(i) = bValues(i)
                    Next
                    Return True
                Else
                    ' A list of a different length replaces m_Languages entirely and has no range
                    ' check; GetUserProperties relies on this branch to install "1;2;...;n" from
                    ' the translation cache.
                    ReDim m_Languages(bValues.GetUpperBound(0))
                    For i As Integer = 0 To bValues.Length - 1
                        m_Languages(i) = bValues(i)
                    Next
                    Return True
                End If
            End If

        End Function

        ''' <summary>
        ''' Works out the order SetPreferredLanguages would produce, on a clone, and returns it as a
        ''' semicolon string without touching m_Languages. One case differs: a list whose length
        ''' differs from the current one is ignored and the current order is returned, where
        ''' SetPreferredLanguages would replace the list.
        ''' </summary>
        Friend Function GetUpdatedPreferredLanguages(Value As String) As String
            Dim lValues() As Integer = CType(m_Languages.Clone, Integer())
            Dim rtn As String
            Dim bValues As String() = Split(Value, ";")

            ' Wenn nur eins angeschaut wird setzen
            If bValues.Length = 1 Then
                Dim n As Integer = bValues(0)
                Dim idx As Integer = Array.IndexOf(lValues, n)
                If idx > 0 Then
                    Array.Copy(lValues, 0, lValues, 1, idx)
                    lValues(0) = n
                ElseIf idx < 0 Then
                    Throw New ArgumentException("Unknown Language")
                End If

            Else
                ' Wenn wirklich geändert, dann alle anschauen...

                If bValues.Length = lValues.Length Then
                    ' Same range rule as in SetPreferredLanguages: each entry must be between 1
                    ' and the list length, or ArgumentException is thrown.
                    Dim anychange As Boolean = False
                    For i As Integer = 0 To bValues.Length - 1
                        anychange = anychange OrElse Not CInt(bValues(i)) = lValues(i)
                        If CInt(bValues(i)) < 1 OrElse CInt(bValues(i)) > bValues.Length Then Throw New ArgumentException("Unknown Language")
                    Next

                    If anychange Then
                        For i As Integer = 0 To bValues.Length - 1
                            lValues(i) = bValues(i)
                        Next
                    End If
                End If
            End If

            ' Serialises the result the same way PreferredLanguages does; for example {2,1,3}
            ' becomes "2;1;3".
            For i As Integer = 0 To lValues.GetUpperBound(0)
                If i > 0 Then
                    rtn += ";"
                End If
                rtn &= lValues(i)
            Next

            Return rtn

        End Function

        ''' <summary>
        ''' When True, GetSetting always returns the default user settings, whatever the database
        ''' registry entry says; only ActivateDefaultUserSettings and DeactivateDefaultUserSettings
        ''' change it.
        ''' </summary>
        Private defaultUserSettingsActivated As Boolean

        ''' <summary>
        ''' Die aktuelle Setzing wird beim Laden nicht mit den Defaults überschrieben
        ''' </summary>
        Public Sub ActivateDefaultUserSettings()
            defaultUserSettingsActivated = True
        End Sub


        Public Sub DeactivateDefaultUserSettings()
            defaultUserSettingsActivated = False
        End Sub

        ''' <summary>
        ''' Die aktuelle Setzing wird beim Laden nicht mit den Defaults überschrieben
        ''' </summary>
        Public ReadOnly Property IsDefaultUserSettingsActivated() As Boolean
            Get
                Return defaultUserSettingsActivated
            End Get
        End Property

        ''' <summary>
        ''' The entry is written for m_Portal.User.ID, the portal's current user, rather than for
        ''' m_ID of this instance.
        ''' </summary>
        Public Sub ActivateUserSettingStoredInDatabase()
            m_Portal.SetUserRegistryEntryValue(UserSettingsInDatabaseRegistryGuid, m_Portal.User.ID, "1", Nothing)
        End Sub

        Public Sub DeactivateUserSettingStoredInDatabase()
            m_Portal.SetUserRegistryEntryValue(UserSettingsInDatabaseRegistryGuid, m_Portal.User.ID, "0", Nothing)
        End Sub

        ''' <summary>
        ''' Read through the portal's RegistryEntryBoolean, which takes no user ID in this call.
        ''' </summary>
        Public ReadOnly Property AreUserSettingStoredInDatabase() As Boolean
            Get
                Return m_Portal.RegistryEntryBoolean(UserSettingsInDatabaseRegistryGuid)
            End Get
        End Property

        ''' <summary>
        ''' Holt für den aktuellen User die Einstellungen für das definierte block
        ''' </summary>
        ''' <param name="BOGUID">Definiert die Context des Block aus dem die Einstellungen kommen sollen</param>
        Public Function GetSetting(ByVal BOGUID As String) As IUserSetting
            ' Picks the settings source in priority order: default settings if activated, then
            ' database settings if the registry entry is true, otherwise local settings. The cache
            ' manager is fetched from ContainerFactory on each call, and the returned setting is
            ' then scoped to BOGUID.
            Dim us As UserSettingType
            If defaultUserSettingsActivated Then
                us = UserSettingType.DefaultUserSettings
            Else
                If AreUserSettingStoredInDatabase Then
                    us = UserSettingType.DatabaseUserSettings
                Else
                    us = UserSettingType.LocalUserSettings
                End If
            End If
            Dim st = ContainerFactory.GetItem(Of IUserSettingsCacheManager)(Nothing).GetSetting(us)
            st.SetBusinessObjectGuid(BOGUID)

            Return st
        End Function

        ''' <summary>
        ''' Selects the source the same way as GetSetting and then also scopes the setting as a
        ''' browse setting for the same GUID.
        ''' </summary>
        Public Function GetBrowseSetting(ByVal BOGUID As String) As IUserSetting
            Dim us = GetSetting(BOGUID)
            us.SetBrowseBusinessObjectGuid(BOGUID)
            Return us
        End Function


        Public ReadOnly Property ID() As Long
            <DebuggerStepThrough()>
            Get
                Return m_ID
            End Get
        End Property

        ''' <summary>
        ''' Pairs the ID with BOID, which asks the portal again on each access.
        ''' </summary>
        Public ReadOnly Property UniqueId As ItemUniqueId
            <DebuggerStepThrough()>
            Get
                Return New ItemUniqueId(ID, BOID)
            End Get
        End Property

        Public ReadOnly Property BOID() As Long
            <DebuggerStepThrough()>
            Get
                Return m_Portal.GetItemBOID(m_ID)
            End Get
        End Property
        ''' <summary>
        ''' Prefers the cached medium text of the user item; if the item is not cached it falls back
        ''' to Name, which is User_Code from the loading constructor, or empty.
        ''' </summary>
        Public ReadOnly Property DisplayName() As String
            <DebuggerStepThrough()>
            Get
                If m_Portal.Cache.CacheExists(ID) Then
                    Return m_Portal.Cache.GetItemTextMedium(ID)
                End If
                Return Name
            End Get
        End Property

        Public ReadOnly Property GUID() As String
            <DebuggerStepThrough()>
            Get
                Return m_GUID
            End Get
        End Property

        Public ReadOnly Property Name() As String
            <DebuggerStepThrough()>
            Get
                Return m_Name
            End Get
        End Property

        ''' <summary>
        ''' Reloads the snapshot of the user item's properties and everything derived from it:
        ''' platform settings from User_Settings, the language order, team IDs and the read-items
        ''' cache. UpdateUser calls it last, and it overwrites m_UserProperties, m_UserPropertyNames
        ''' and m_PropertyValues entirely.
        ''' </summary>
        Friend Sub GetUserProperties()

            ' The item is opened for write from the application's start item, and the outer
            ' Finally closes it even if reading the properties throws.
            Dim ui As BusinessItem = m_Portal.Application.m_StartItem.OpenItem(ID, BusinessItem.OpenStyle.OpenForWrite, False, Nothing)
            Try
                ' Sized to the property count so the loop can fill it by index; if a TeamIDs entry
                ' is needed, ReDim Preserve grows it by one.
                ReDim m_UserProperties(ui.Properties.Count - 1)

                m_UserPropertyNames = New Dictionary(Of System.String, Integer)(StringComparer.InvariantCultureIgnoreCase)

                m_PropertyValues = New Hashtable
                Dim i As Integer
                Dim objEnum As IEnumerator
                Dim de As DictionaryEntry
                Dim bp As BusinessProperty
                Try
                    objEnum = ui.Properties.GetEnumerator
                    While objEnum.MoveNext
                        de = CType(objEnum.Current, DictionaryEntry)
                        bp = de.Value
                        m_UserProperties(i).Name = bp.Name
                        m_UserProperties(i).Value = ""
                        m_UserProperties(i).DataType = bp.DataType
                        ' Byte and binary properties stay out of the string snapshot, and a value
                        ' that cannot be converted to String is caught and left as an empty
                        ' string.
                        If bp.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tBytes AndAlso bp.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tBinary Then
                            Try
                                m_UserProperties(i).Value = bp.Value
                            Catch
                            End Try
                        End If
                        ' The key is lower-cased with the invariant culture and the dictionary
                        ' also compares case-insensitively; a second property with the same name
                        ' in any casing makes Add throw, which ends the load after the item is
                        ' closed.
                        m_UserPropertyNames.Add(m_UserProperties(i).Name.ToLower(Globalization.CultureInfo.InvariantCulture), i)
                        i = i + 1
                        ' m_PropertyValues receives the raw value, bytes included;
                        ' ReadPlattformSettings below depends on this to decode User_Settings.
                        m_PropertyValues.Add(bp.Name, bp.Value)

                    End While
                Finally
                    ' Disposes the enumerator only if it supports IDisposable, because the
                    ' IEnumerator interface does not include Dispose.
                    If TypeOf objEnum Is IDisposable Then
                        TryCast(objEnum, IDisposable).Dispose()
                    End If
                End Try

                ' Ensures a TeamIDs property exists for FilloutTeamIds and IntelliSense. The
                ' placeholder "0" parses to team ID 0, which IsTeamMember never matches because it
                ' rejects 0.
                If Not ui.Properties.Exists("TeamIDs") Then
                    ReDim Preserve m_UserProperties(i)
                    m_UserProperties(i).Name = "TeamIDs"
                    m_UserProperties(i).DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tString
                    m_UserProperties(i).Value = "0"
                    m_UserPropertyNames.Add(m_UserProperties(i).Name.ToLower(Globalization.CultureInfo.InvariantCulture), i)
                    i = i + 1
                    m_PropertyValues.Add("TeamIDs", "0")
                End If

            Finally
                Try
                    ui.Close()
                Catch
                End Try
            End Try

            ' With no User_Settings value, m_Settings ends up empty; a value that is not a byte
            ' array throws in the CType inside ReadPlattformSettings and is caught there.
            ReadPlattformSettings(m_PropertyValues("User_Settings"))

            Try
                Dim langGuid As String

                Try
                    Dim de As String = String.Empty
                    ' Builds "1;2;...;n" from the translation cache's caption count, for example
                    ' "1;2;3" for three captions, and installs it. When the count differs from the
                    ' current length this takes the replacing branch of SetPreferredLanguages; on
                    ' failure the old list stays.
                    For i = 1 To m_Portal.m_TranslationCache.CaptionCount
                        If i > 1 Then de += ";"
                        de &= i
                    Next
                    SetPreferredLanguages(de)
                Catch

                End Try

                ' The user's registry entry for this GUID holds a translation item GUID. Its
                ' Translation_Code goes through the single-value branch and becomes the first
                ' language; that branch throws if the number is not in the list just installed,
                ' and the outer Catch swallows the error.
                langGuid = m_Portal.GetUserRegistryEntryValue("8282724a-202c-46f2-a004-e62514a93dee", ID)
                If Not String.IsNullOrEmpty(langGuid) Then
                    SetPreferredLanguages(m_Portal.Cache.GetItemText(m_Portal.GetItemIDbyGUID(langGuid), "[{Translation_Code}]"))
                End If
            Catch
            End Try

            Try
                ' Errors while parsing teams are swallowed so that InitItemRead still runs.
                FilloutTeamIds()
            Catch
            End Try

            ' Runs last, once the properties are loaded; it swallows its own errors.
            InitItemRead()
        End Sub

        ''' <summary>
        ''' Looks up the raw value by exact property name; an unknown name returns Nothing, which is
        ''' how a Hashtable reports a missing key.
        ''' </summary>
        <DebuggerStepThrough()>
        Public Function GetPropertyValue(ByVal PropertyName As String) As Object
            Return m_PropertyValues(PropertyName)
        End Function

        ''' <summary>
        ''' Registers three groups and their entries. The insertion text of each entry is the key
        ''' wrapped in [{ }]; role checks get the prefix CurrentUserFunction., and user properties
        ''' get the prefix CurrentUser.
        ''' </summary>
        Public Sub OnCollectIntelliSenseItems(ispp As IntelliSensePropertyCollector) Implements IntelliSensePropertyProvider.OnCollectIntelliSenseItems
            Dim i As Integer
            Dim propNames(m_UserProperties.GetUpperBound(0)) As String
            Dim key As String
            For i = 0 To m_UserProperties.GetUpperBound(0)
                propNames(i) = m_UserProperties(i).Name
            Next

            ' User properties are offered in sorted order; the fixed entries below keep the order
            ' in which they are added.
            Array.Sort(propNames)

            ispp.AddGroup("MostUsed", "MostUsed", "")
            ispp.AddGroup("Functions", "Functions", "")
            ispp.AddGroup("CurrentUser", "CurrentUser", "people")

            key = "CurrentUserID"
            ispp.Add(key, key, "[{" & key & "}]", "MostUsed")
            key = "CurrentUserGuid"
            ispp.Add(key, key, "[{" & key & "}]", "MostUsed")
            key = "CurrentUserName"
            ispp.Add(key, key, "[{" & key & "}]", "MostUsed")
            key = "CurrentMachineName"
            ispp.Add(key, key, "[{" & key & "}]", "MostUsed")

            key = "CurrentLanguage"
            ispp.Add(key, key, "[{" & key & "}]", "MostUsed")
            key = "CurrentDate"
            ispp.Add(key, key, "[{" & key & "}]", "MostUsed")
            key = "CurrentDateTime"
            ispp.Add(key, key, "[{" & key & "}]", "MostUsed")
            key = "CurrentTime"
            ispp.Add(key, key, "[{" & key & "}]", "MostUsed")
            key = "ControlName"
            ispp.Add(key, key, "[{" & key & "}]", "MostUsed")
            key = "Item_ID"
            ispp.Add(key, key, "[{" & key & "}]", "MostUsed")
            key = "Item_Guid"
            ispp.Add(key, key, "[{" & key & "}]", "MostUsed")
            key = "Item_BOID"
            ispp.Add(key, key, "[{" & key & "}]", "MostUsed")

            key = "GetItemIDbyGuid(#Item_Guid#)"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")
            key = "GetItemGuidByID(#Item_ID#)"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")
            key = "GetBusinessObjectMemberIDs(#BusinessObjectGroup_Guid#)"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")
            key = "Format(#Value#, #Format#, #AsSQL=1#)"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")
            key = "PropertyCondition(#Expression#)"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")
            key = "IsInRole(#RoleGuid#)"
            ' Entries with the CurrentUserFunction. prefix are named like IsInRole,
            ' IsSolutionDeveloper, IsAPIUser and IsAdmin on this class.
            ispp.Add(key, key, "[{CurrentUserFunction." & key & "}]", "Functions")
            key = "IsSolutionDeveloper(#SolutionGuid#)"
            ispp.Add(key, key, "[{CurrentUserFunction." & key & "}]", "Functions")
            key = "IsAPIUser"
            ispp.Add(key, key, "[{CurrentUserFunction." & key & "}]", "Functions")
            key = "IsAdmin"
            ispp.Add(key, key, "[{CurrentUserFunction." & key & "}]", "Functions")
            key = "Translation(#Key#)"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")
            key = "NewGuid()"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")
            key = "PropertyIfExists(#propertyname#[,#defaultvalue#[,#sqlconform]])"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")
            key = "If(#condition#,#true#,#false#)"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")

            key = "Or(#condition1#,#condition2#)"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")
            key = "And(#condition1#,#condition2#)"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")
            key = "Not(#condition#)"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")
            key = "CleanText(#text#)"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")

            key = "RegistryEntry(#guid#[,#cacheformat#])"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")
            key = "InvokeFunction(#text#)"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")

            key = "Cache(#Translatepath#[,#cacheformat#])"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")

            key = "GetDimensionIds(#code#)"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")
            key = "GetActiveIdentifierIds(#userId#)"
            ispp.Add(key, key, "[{" & key & "}]", "Functions")

            ' Properties whose names start with item_, in any casing, are left out of the
            ' CurrentUser group; the generic Item_ entries are already in MostUsed.
            For i = 0 To propNames.GetUpperBound(0)
                key = propNames(i)
                If Not key.StartsWith("item_", StringComparison.InvariantCultureIgnoreCase) Then
                    ispp.Add(key, key, "[{CurrentUser." & key & "}]", "CurrentUser")
                End If
            Next
        End Sub

        ''' <summary>
        ''' Both fields start at construction time, so SetActive queues its first session update
        ''' only after a minute has passed.
        ''' </summary>
        Private m_lastActive As Date = DateTime.Now
        Private m_lastReportedActive As Date = DateTime.Now

        ''' <summary>
        ''' Records activity and queues an update of the session's last-active date in the caller's
        ''' script at most once a minute. Example: last reported at t, a call at t+30s only
        ''' refreshes m_lastActive, while a call at t+61s queues the UPDATE and moves
        ''' m_lastReportedActive to that time. With dbs Nothing only m_lastActive changes, and the
        ''' statement runs only when the caller executes dbs.
        ''' </summary>
        Friend Sub SetActive(ByVal dbs As DBScript)
            m_lastActive = DateTime.Now
            If dbs IsNot Nothing Then
                If m_lastReportedActive.AddMinutes(1) < m_lastActive Then
                    dbs.AddSQLIgnoreException("UPDATE tbw2Sessions SET Session_LastActiveTickDate=getdate() WHERE Session_ID=" & m_Portal.SessionID)
                    m_lastReportedActive = m_lastActive
                End If
            End If
        End Sub

        ''' <summary>
        ''' In-memory set of item IDs this user has read. Keys are boxed Long values, so lookups
        ''' must pass a Long: a boxed Integer with the same number is a different Hashtable key.
        ''' </summary>
        Private m_ItemReads As New Hashtable

        ''' <summary>
        ''' Rebuilds the cache from tbw2ItemsReads. Clear comes after the query, so if the query
        ''' throws, the previous contents remain.
        ''' </summary>
        Friend Sub InitItemRead()
            Try
                Dim t As Table = m_Portal.GetTable("SELECT ItemRead_Item_ID FROM tbw2ItemsReads WHERE ItemRead_User_ID=" & ID)
                m_ItemReads.Clear()
                For i = 0 To t.RowCount - 1
                    ' The column value is converted by the ByVal Long parameter, which keeps every
                    ' key a Long.
                    UpdateItemReadCache(t.GetValue(i, 0), True)
                Next
            Catch
                'return data as they are
            End Try
        End Sub

        ''' <summary>
        ''' The getter checks only the in-memory cache. The setter writes to the database, posts a
        ''' server event, updates the cache and then passes the change on to related parents through
        ''' RaiseItemReadChanged.
        ''' </summary>
        Public Property IsItemRead(ItemID As Long) As Boolean
            Get
                Return m_ItemReads.ContainsKey(ItemID)
            End Get
            Set(value As Boolean)
                ' Item 0 is ignored, and a value the cache already reflects returns early without
                ' touching the database.
                If ItemID = 0 Then Exit Property
                Try
                    Dim boid As Long
                    boid = m_Portal.GetItemBOID(ItemID)
                    If value Then
                        If m_ItemReads.ContainsKey(ItemID) Then Return
                        Using dbs As DBScript = m_Portal.CreateDBScript
                            dbs.AutomaticCacheUpdate = False
                            dbs.AddBeginTransaction()
                            dbs.AddCommitAllTransactionsOnExecute()

                            ' The NOT EXISTS guard keeps the insert from adding a second row when
                            ' the row exists but the cache did not know it; the insert and the
                            ' server event commit in one transaction.
                            dbs.AddSQL("IF NOT EXISTS (SELECT 1 FROM tbw2ItemsReads WHERE ItemRead_Item_ID = @1 AND ItemRead_User_ID = @2) BEGIN INSERT INTO tbw2ItemsReads (ItemRead_Item_ID, ItemRead_User_ID) VALUES (@1, @2) END", ItemID, ID)
                            m_Portal.PostServerEvent(dbs, ServerEventEnum.ItemReadEvent, ItemID, boid, ID, ID, "", "")
                            dbs.Execute()
                        End Using
                        ' The cache changes only after Execute succeeds. On an exception the Catch
                        ' traces it, and neither the cache nor the notifications change.
                        m_ItemReads(ItemID) = True
                        RaiseItemReadChanged(ItemID)
                    Else
                        If Not m_ItemReads.ContainsKey(ItemID) Then Return
                        Using dbs As DBScript = m_Portal.CreateDBScript
                            dbs.AutomaticCacheUpdate = False
                            dbs.AddBeginTransaction()
                            dbs.AddCommitAllTransactionsOnExecute()
                            dbs.AddSQL("DELETE FROM tbw2ItemsReads WHERE ItemRead_User_ID=" & ID & " AND ItemRead_Item_ID=" & ItemID)
                            m_Portal.PostServerEvent(dbs, ServerEventEnum.ItemUnreadEvent, ItemID, boid, ID, ID, "", "")
                            dbs.Execute()
                        End Using
                        m_ItemReads.Remove(ItemID)
                        RaiseItemReadChanged(ItemID)
                    End If
                Catch ex As Exception
                    m_Portal.Trace.BW2Trace(ex, Me)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Bulk form of the IsItemRead setter, using one transaction for all items. Items already
        ''' in the requested state are skipped when the script is built, and each statement is added
        ''' with AddSQLIgnoreException. Afterwards every ID in ItemIDs, skipped ones included, is
        ''' updated in the cache and passed to RaiseItemsReadsChanged. An empty array returns at
        ''' once, and Nothing throws on Length, outside the Try.
        ''' </summary>
        Public Sub SetItemsRead(ItemIDs() As Long, value As Boolean)
            If ItemIDs.Length = 0 Then Exit Sub
            Try
                If value Then
                    Using dbs As DBScript = m_Portal.CreateDBScript
                        dbs.AutomaticCacheUpdate = False
                        dbs.AddBeginTransaction()
                        dbs.AddCommitAllTransactionsOnExecute()

                        For Each itemId As Long In ItemIDs
                            ' Already cached as read, so this ID gets neither an insert nor an
                            ' event.
                            If m_ItemReads.ContainsKey(itemId) Then Continue For
                            dbs.AddSQLIgnoreException("IF NOT EXISTS (SELECT 1 FROM tbw2ItemsReads WHERE ItemRead_Item_ID = @1 AND ItemRead_User_ID = @2) BEGIN INSERT INTO tbw2ItemsReads (ItemRead_Item_ID, ItemRead_User_ID) VALUES (@1, @2) END", itemId, ID)
                            Dim boid = m_Portal.GetItemBOID(itemId)
                            m_Portal.PostServerEvent(dbs, ServerEventEnum.ItemReadEvent, itemId, boid, ID, ID, "", "")
                        Next

                        dbs.Execute()
                    End Using
                    For i = 0 To ItemIDs.GetUpperBound(0)
                        m_ItemReads(ItemIDs(i)) = True
                    Next
                    RaiseItemsReadsChanged(ItemIDs)
                Else
                    Using dbs As DBScript = m_Portal.CreateDBScript
                        dbs.AutomaticCacheUpdate = False
                        dbs.AddBeginTransaction()
                        dbs.AddCommitAllTransactionsOnExecute()

                        For Each itemId As Long In ItemIDs
                            If Not m_ItemReads.ContainsKey(itemId) Then Continue For

                            dbs.AddSQLIgnoreException("DELETE FROM tbw2ItemsReads WHERE ItemRead_User_ID=" & ID & " AND ItemRead_Item_ID=" & itemId)
                            Dim boid = m_Portal.GetItemBOID(itemId)
                            m_Portal.PostServerEvent(dbs, ServerEventEnum.ItemUnreadEvent, itemId, boid, ID, ID, "", "")
                        Next
                        dbs.Execute()
                    End Using
                    For i = 0 To ItemIDs.GetUpperBound(0)
                        m_ItemReads.Remove(ItemIDs(i))
                    Next
                    RaiseItemsReadsChanged(ItemIDs)
                End If
            Catch ex As Exception
                m_Portal.Trace.BW2Trace(ex, Me)
            End Try
        End Sub

        ''' <summary>
        ''' Passes a batch of read changes on to parents. It groups the items by business object,
        ''' finds for each group the parent items referenced by properties flagged
        ''' m_RefreshRelatedItem, and posts an ItemReadEvent for each of those parents. Finally it
        ''' raises the portal's per-item and update-complete notifications. Errors in the parent
        ''' phase are swallowed so the notifications below still run.
        ''' </summary>
        Friend Sub RaiseItemsReadsChanged(ItemIDs() As Long)
            Try
                Dim boids As Long() = m_Portal.GetItemsBOIDs(ItemIDs)
                Dim groupedByBoid As New Hashtable
                For i = 0 To boids.GetUpperBound(0)
                    ' Items whose BOID resolves to 0 are left out of the parent lookup but still
                    ' get the per-item notification further down.
                    If boids(i) = 0 Then Continue For
                    Dim lst As ArrayList = groupedByBoid(boids(i))
                    If lst Is Nothing Then
                        lst = New ArrayList
                        groupedByBoid(boids(i)) = lst
                    End If
                    lst.Add(ItemIDs(i))
                Next

                For Each de2 As DictionaryEntry In groupedByBoid
                    Dim boid As Long = CType(de2.Key, Long)
                    Dim lst As ArrayList = CType(de2.Value, ArrayList)
                    Dim searchBoi As BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(boid)
                    Dim i As Integer
                    ' Joined IDs for the IN list; for example items 5 and 7 give "5,7".
                    Dim allID As String = Join(lst.ToArray, ",")
                    Dim refreshRelatedBOIs As New ArrayList
                    ' Collects the indexes of properties that point to an item whose read state
                    ' must be refreshed.
                    For i = 0 To searchBoi.PropertyInfos.Count - 1
                        If searchBoi.PropertyInfos(i).m_RefreshRelatedItem Then
                            refreshRelatedBOIs.Add(i)
                        End If
                    Next

                    If refreshRelatedBOIs.Count > 0 Then
                        ' Fill Out Parent Items
                        Dim allParents As New Hashtable
                        Using dbs As DBScript = m_Portal.CreateDBScript
                            dbs.AutomaticCacheUpdate = False
                            Dim prop As String = ""
                            Dim partnerProperties As New Hashtable
                            Dim partnerTables As New Hashtable

                            ' Groups the flagged properties by table so each table is queried
                            ' once. Example: properties A and B on table T and C on table U give
                            ' {T: "A,B", U: "C"}. T's select is then SELECT DISTINCT A,B, followed
                            ' by T's BOID column, FROM T and WHERE on its ID column IN (5,7).
                            For i = 0 To refreshRelatedBOIs.Count - 1
                                Dim searchPi As PropertyInfo = searchBoi.PropertyInfos(refreshRelatedBOIs(i))
                                prop = CStr(partnerProperties(searchPi.m_Table)) & ""
                                If prop.Length > 0 Then prop += ","
                                prop += searchPi.m_Name

                                If Not partnerProperties.ContainsKey(searchPi.m_Table) Then
                                    Dim pIDColumn As String = m_Portal.ConfigurationInfo.GetTableInfo(searchPi.m_Table).IDColumn
                                    Dim pBOIDColumn As String = m_Portal.ConfigurationInfo.GetTableInfo(searchPi.m_Table).BOIDColumn
                                    ' The FROM part is built once per table and covers all IDs in
                                    ' one IN list. It also selects the table's BOID column, which
                                    ' holds the child's BOID, not the parent's.
                                    partnerTables(searchPi.m_Table) = " " & pBOIDColumn & " FROM " & searchPi.m_Table & " WHERE " & pIDColumn & " IN (" & allID & ")"
                                End If
                                partnerProperties(searchPi.m_Table) = prop
                                searchPi = Nothing
                            Next
                            If partnerProperties.Count > 0 Then
                                Dim de3 As DictionaryEntry
                                For Each de3 In partnerProperties
                                    dbs.AddSelect("Parent_" & CStr(de3.Key), "SELECT DISTINCT " & CStr(de3.Value) & ", " & CStr(partnerTables(de3.Key)))
                                Next
                            End If
                            Dim r As ResultSet = dbs.Execute()

                            ' Each flagged property reads column 0 of its table's result, which
                            ' holds the first property listed for that table.
                            For i = 0 To refreshRelatedBOIs.Count - 1
                                Dim searchPi As PropertyInfo = searchBoi.PropertyInfos(refreshRelatedBOIs(i))
                                If searchPi.m_RefreshRelatedItem Then
                                    Dim t As Table = r.GetTable("Parent_" & searchPi.m_Table)
                                    For j = 0 To t.RowCount - 1
                                        Dim parentId As Long = t.GetValue(j, 0)
                                        ' Parents that are themselves in the batch are skipped
                                        ' because they get their own notification, and the
                                        ' Hashtable keys remove duplicates when several items
                                        ' share a parent.
                                        If parentId <> 0 AndAlso Array.IndexOf(ItemIDs, parentId) = -1 Then
                                            allParents(parentId) = m_Portal.GetItemBOID(parentId)
                                        End If
                                    Next
                                End If
                                searchPi = Nothing
                            Next
                        End Using

                        If allParents.Count > 0 Then
                            Using dbs As DBScript = m_Portal.CreateDBScript
                                dbs.AutomaticCacheUpdate = False
                                dbs.AddBeginTransaction()
                                dbs.AddMark("Update Parent Properties")
                                Dim parentEntry As DictionaryEntry
                                For Each parentEntry In allParents
                                    Dim itemID As Long = parentEntry.Key
                                    Dim itemBoid As Long = parentEntry.Value
                                    Dim boi As BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(itemBoid)
                                    ' Parents whose business object allows server events for
                                    ' create, update and delete get a regular server event; the
                                    ' others get a local one. Long.MaxValue takes the place where
                                    ' the read paths pass the user ID.
                                    If boi.AllowServerEventsCreateUpdateDelete Then
                                        m_Portal.PostServerEvent(dbs, ServerEventEnum.ItemReadEvent, itemID, boi.ID, ID, Long.MaxValue, "", "")
                                    Else
                                        m_Portal.PostLocalServerEvent(dbs, ServerEventEnum.ItemReadEvent, itemID, boi.ID, ID, Long.MaxValue, "", "")
                                    End If
                                Next
                                dbs.AddCommitAllTransactionsOnExecute()

                                dbs.Execute()
                            End Using
                        End If
                    End If
                Next

            Catch
            End Try
            ' Each item is notified in its own Try so one failing handler does not stop the rest;
            ' RaiseServerEventUpdateComplete then runs once for the whole batch.
            For i = 0 To ItemIDs.GetUpperBound(0)
                Try
                    m_Portal.RaiseItemReadChanged(ItemIDs(i))
                Catch
                End Try
            Next

            Try
                m_Portal.RaiseServerEventUpdateComplete()
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Single-item form of RaiseItemsReadsChanged. It selects the flagged properties from the
        ''' item's own row, posts an ItemReadEvent for each distinct parent other than the item
        ''' itself, and then raises the portal notifications.
        ''' </summary>
        Friend Sub RaiseItemReadChanged(ItemID As Long)
            Try
                Dim boid As Long = m_Portal.GetItemBOID(ItemID)
                ' Fill Out Parent Items

                Dim searchBoi As BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(boid)
                Dim i As Integer
                Dim refreshRelatedBOIs As New ArrayList
                For i = 0 To searchBoi.PropertyInfos.Count - 1
                    If searchBoi.PropertyInfos(i).m_RefreshRelatedItem Then
                        refreshRelatedBOIs.Add(i)
                    End If
                Next
                If refreshRelatedBOIs.Count > 0 Then
                    Dim allParents As New Hashtable
                    Using dbs As DBScript = m_Portal.CreateDBScript
                        dbs.AutomaticCacheUpdate = False
                        Dim prop As String = ""
                        Dim pspec As DictionaryEntry
                        Dim partnerProperties As New Hashtable
                        Dim partnerTables As New Hashtable
                        For i = 0 To refreshRelatedBOIs.Count - 1
                            Dim searchPi As PropertyInfo = searchBoi.PropertyInfos(refreshRelatedBOIs(i))
                            prop = CStr(partnerProperties(searchPi.m_Table)) & ""
                            If prop.Length > 0 Then prop += ","
                            prop += searchPi.m_Name

                            If Not partnerProperties.ContainsKey(searchPi.m_Table) Then
                                Dim pIDColumn As String = m_Portal.ConfigurationInfo.GetTableInfo(searchPi.m_Table).IDColumn
                                ' Unlike the batch version, the query targets only this item's row
                                ' and selects no BOID column; each parent's BOID is looked up
                                ' later.
                                partnerTables(searchPi.m_Table) = " FROM " & searchPi.m_Table & " WHERE " & pIDColumn & "=" & CStr(ItemID)
                            End If
                            partnerProperties(searchPi.m_Table) = prop
                            searchPi = Nothing
                        Next
                        If partnerProperties.Count > 0 Then
                            For Each pspec In partnerProperties
                                dbs.AddSelect("Parent_" & CStr(pspec.Key), "SELECT " & CStr(pspec.Value) & CStr(partnerTables(pspec.Key)))
                            Next
                        End If
                        Dim r As ResultSet = dbs.Execute()

                        For i = 0 To refreshRelatedBOIs.Count - 1
                            Dim searchPi As PropertyInfo = searchBoi.PropertyInfos(refreshRelatedBOIs(i))
                            If searchPi.m_RefreshRelatedItem Then
                                ' Reads this property from the first row by column name; a value
                                ' of 0 or the item's own ID is not treated as a parent.
                                Dim parentId As Long = r.GetValue("Parent_" & searchPi.m_Table, searchPi.m_Name)
                                If parentId <> ItemID AndAlso parentId <> 0 Then
                                    allParents(parentId) = parentId
                                End If
                            End If
                            searchPi = Nothing
                        Next
                    End Using

                    If allParents.Count > 0 Then
                        Using dbs As DBScript = m_Portal.CreateDBScript
                            dbs.AutomaticCacheUpdate = False
                            dbs.AddBeginTransaction()
                            dbs.AddMark("Update Parent Properties")
                            For Each de2 As DictionaryEntry In allParents
                                Dim parentItemId As Long = de2.Key
                                Dim parentBOID As Long = m_Portal.GetItemBOID(parentItemId)
                                Dim boi As BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(parentBOID)
                                If boi.AllowServerEventsCreateUpdateDelete Then
                                    m_Portal.PostServerEvent(dbs, ServerEventEnum.ItemReadEvent, parentItemId, boi.ID, ID, Long.MaxValue, "", "")
                                Else
                                    m_Portal.PostLocalServerEvent(dbs, ServerEventEnum.ItemReadEvent, parentItemId, boi.ID, ID, Long.MaxValue, "", "")
                                End If
                            Next

                            dbs.AddCommitAllTransactionsOnExecute()
                            dbs.Execute
                        End Using
                    End If

                End If
            Catch
            End Try

            ' Runs even when the parent phase failed, because that phase swallows its exceptions
            ' above.
            Try
                m_Portal.RaiseItemReadChanged(ItemID)
            Catch
            End Try

            Try
                m_Portal.RaiseServerEventUpdateComplete()
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Changes only the in-memory cache, with no database write and no notification;
        ''' InitItemRead uses it to load rows that already exist.
        ''' </summary>
        Friend Sub UpdateItemReadCache(ItemID As Long, Optional isRead As Boolean = True)
            If isRead Then
                If Not m_ItemReads.ContainsKey(ItemID) Then
                    m_ItemReads(ItemID) = True
                End If
            Else
                m_ItemReads.Remove(ItemID)
            End If
        End Sub

        ''' <summary>
        ''' Adds a conditional insert or delete and its server event to the caller's script without
        ''' running it, and leaves m_ItemReads unchanged. itemId 0 throws ArgumentException.
        ''' </summary>
        Public Sub SetItemRead(dbs As Database.DBScript, itemId As Long, itemBoid As Long, Optional userId As Long = 0, Optional isRead As Boolean = True)
            If itemId = 0 Then
                Throw New ArgumentException("itemId")
            End If

            SetItemReadByIdSqlString(dbs, itemId.ToString, itemBoid, userId, isRead)
        End Sub

        ''' <summary>
        ''' GUID overload: ResolveID.GetResolverString turns the GUID into an SQL expression, so the
        ''' item ID is resolved inside the script when it runs.
        ''' </summary>
        Public Sub SetItemRead(dbs As Database.DBScript, itemGuid As String, itemBoid As Long, Optional userId As Long = 0, Optional isRead As Boolean = True)
            If String.IsNullOrEmpty(itemGuid) Then
                Throw New ArgumentException("itemGuid")
            End If

            SetItemReadByIdSqlString(dbs, BusinessObjects.ResolveID.GetResolverString(dbs, itemGuid), itemBoid, userId, isRead)
        End Sub

        ''' <summary>
        ''' userId 0 means this user. The existence check wraps the insert or delete and the
        ''' event, so the event is posted only when a row actually changes. ID is passed as the
        ''' acting user and userId as the affected one.
        ''' </summary>
        Private Sub SetItemReadByIdSqlString(dbs As Database.DBScript, itemIdSqlString As String, itemBoid As Long, userId As Long, isRead As Boolean)

            If itemBoid = 0 Then
                Throw New ArgumentException("itemBoid")
            End If

            If userId = 0 Then
                userId = ID
            End If

            Dim serverEventType As ServerEventEnum = ServerEventEnum.ItemReadEvent

            ' The first-of select named CheckItemRead feeds the AddIf below: marking read goes
            ' ahead only if no row exists, and marking unread only if a row exists. Example:
            ' marking item 42 read when its row already exists skips both the insert and the
            ' event.
            dbs.AddSelectFirstOf("CheckItemRead", "SELECT ItemRead_Item_ID FROM tbw2ItemsReads WHERE ItemRead_User_ID = " & userId & " AND ItemRead_Item_ID = " & itemIdSqlString)
            If isRead Then
                dbs.AddIf(DBCondition.Empty, "CheckItemRead")
                dbs.AddSQL("INSERT INTO tbw2ItemsReads (ItemRead_User_ID,ItemRead_Item_ID) VALUES (" & userId & "," & itemIdSqlString & ")")
            Else
                dbs.AddIf(DBCondition.NonEmpty, "CheckItemRead")
                dbs.AddSQL("DELETE FROM tbw2ItemsReads WHERE ItemRead_User_ID=" & userId & " AND ItemRead_Item_ID=" & itemIdSqlString)
                serverEventType = ServerEventEnum.ItemUnreadEvent
            End If

            m_Portal.PostServerEvent(dbs, serverEventType, itemIdSqlString, CStr(itemBoid), ID, userId, "", "")
            dbs.AddEndIf()

            ' Stores the BOID under the same SQL text that refers to the item, so for the GUID
            ' overload the key is the resolver expression rather than a numeric ID.
            m_Portal.m_BOIDCache(itemIdSqlString) = itemBoid
        End Sub

        ''' <summary>
        ''' A trusted API user passes every role except the one given by the GUID below. That role,
        ''' and every role for other users, is decided by m_UserRoles as loaded by UpdateUser.
        ''' </summary>
        Public Function IsInRole(ByVal RoleGUID As String) As Boolean

            'Administrator above all

            If RoleGUID <> "e9454279-6ebb-4c73-86db-0e23515a124c" AndAlso IsAPIUser Then
                Return True
            End If

            Return m_UserRoles.IsInRole(RoleGUID)
        End Function

        ''' <summary>
        ''' Set only while ExecuteAsSuperUser runs an action; at other times IsSolutionDeveloper
        ''' depends on the role given by the GUID below, which API users do not get automatically
        ''' from IsInRole.
        ''' </summary>
        Private _isSolutionDeveloper As Boolean = False
        Public ReadOnly Property IsSolutionDeveloper() As Boolean
            Get
                Return _isSolutionDeveloper OrElse IsInRole("e9454279-6ebb-4c73-86db-0e23515a124c")
            End Get
        End Property

        ''' <summary>
        ''' IsAdmin needs either the API flag, or portal administrator rights together with a true
        ''' portal registry entry under the GUID below; without that entry a portal administrator is
        ''' not IsAdmin.
        ''' </summary>
        Public ReadOnly Property IsAdmin() As Boolean
            Get
                If IsAPIUser Then
                    Return True
                End If
                Return IsPortalAdministrator AndAlso m_Portal.RegistryEntryBoolean("54684313-e96f-4125-92bb-296810327535")
            End Get
        End Property

        ''' <summary>
        ''' API users count as portal administrators here. IsInRole would also return True for them,
        ''' because this role GUID is not the excluded one, so the explicit check only ends the test
        ''' early.
        ''' </summary>
        Public ReadOnly Property IsPortalAdministrator() As Boolean
            Get
                Return IsAPIUser OrElse IsInRole("819a0c28-d301-4ba4-a4cd-eb82ff23618a")
            End Get
        End Property

        ''' <summary>
        ''' Every portal administrator is also a SaaS administrator; the extra role only widens the
        ''' set.
        ''' </summary>
        Public ReadOnly Property IsPortalSaaSAdministrator() As Boolean
            Get
                Return IsPortalAdministrator OrElse IsInRole("126bd88c-3d0e-453a-83b9-220125ff1217")
            End Get
        End Property

        ''' <summary>
        ''' Team ID 0 throws ArgumentException. The set is filled by FilloutTeamIds during
        ''' GetUserProperties, so it is empty before loading.
        ''' </summary>
        Public Function IsTeamMember(teamId As Long) As Boolean
            If teamId = 0 Then
                Throw New ArgumentException("teamId")
            End If
            Return TeamIds.Contains(teamId)
        End Function

        ''' <summary>
        ''' Returns the live set. A later reload puts a new set in the field, so an earlier
        ''' reference keeps the old contents.
        ''' </summary>
        Public Function GetTeamIds() As IEnumerable(Of Long)
            Return TeamIds
        End Function

        ''' <summary>
        ''' Parses the comma-separated TeamIDs property and skips entries that are not valid Long
        ''' numbers; for example "12,x,34" gives {12, 34}. A missing or empty property leaves the
        ''' set empty.
        ''' </summary>
        Private Sub FilloutTeamIds()
            TeamIds = New HashSet(Of Long)()

            If Not m_PropertyValues.ContainsKey("TeamIDs") Then
                Return
            End If

            Dim teamIdsString As String = Convert.ToString(GetPropertyValue("TeamIDs"))
            If String.IsNullOrEmpty(teamIdsString) Then
                Return
            End If

            Dim items As String() = teamIdsString.Split(","c)
            For Each item As String In items
                Dim teamId As Long = 0
                If Long.TryParse(item, teamId) Then
                    TeamIds.Add(teamId)
                End If
            Next
        End Sub


        ''' <summary>
        ''' Detects whether condition uses the placeholder toTest. Only that name is mapped to a
        ''' random marker, and the method checks whether the marker appears in the expanded text;
        ''' the GUID in the marker keeps it from matching ordinary condition text.
        ''' </summary>
        Private Function HasReplacement(bitem As IControlDataProvider, condition As String, toTest As String) As Boolean
            Dim rep As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
            Dim unlikely As String = "%%%%****" & System.Guid.NewGuid.ToString() & "~~~~"
            rep(toTest) = unlikely
            Dim txt As String = bitem.ReplaceSQL(condition, True, rep, False)
            If txt.IndexOf(unlikely) >= 0 Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Returns True for admins and for business objects without item security. With item
        ''' security, a new item (ID 0) is refused, and so is an item that cannot be opened. An
        ''' opened item is allowed if its security flag is off; with the flag on, it is allowed only
        ''' if the delete security template selects its row.
        ''' </summary>
        Public Function HasItemPermissionDelete(boi As BusinessObjectInfo, itemID As Long) As Boolean
            If IsAdmin Then Return True

            Dim allow As Boolean = True

            Dim ItemTableName As String = ""
            Dim ItemColumnPrefix As String = ""

            ' CheckItemSecurity fills ItemTableName and ItemColumnPrefix through its ByRef
            ' arguments, and both the flag property name and the query below use them.
            If BusinessItem.CheckItemSecurity(boi, ItemTableName, ItemColumnPrefix) Then
                If itemID = 0 Then
                    ' neues Item - Create Rechte
                    Return False
                Else
                    Dim li As BusinessItem = Portal.CurrentInstance.OpenItem(itemID, BusinessItem.OpenStyle.OpenForWrite, Nothing)
                    If li Is Nothing Then Return False
                    Try
                    If CBool(li.Properties(ItemColumnPrefix & "_ItemSecurityActive").Value) Then
                        Dim sel As String = "SELECT TOP 1 " & ItemColumnPrefix & "_ID FROM " & ItemTableName & " WHERE " & ItemColumnPrefix & "_ID = " & CStr(itemID) & " AND " &
                                            "([{IsAdmin()}]=1 OR ([{SQLTemplate.ItemsSecuritySettings.SecurityDelete(COLUMNPREFIX=" & ItemColumnPrefix & ")}]))"
                        ' The start item's ReplaceSQL expands the template placeholders before
                        ' execution; a result of 0 refuses deletion.
                        If CLng(Portal.CurrentInstance.GetSQLValue(Portal.CurrentInstance.Application.StartItem.ReplaceSQL(sel, False, Nothing, False))) = 0 Then
                            allow = False
                        End If

                    End If
                    Finally
                        li.Close()
                    End Try
                End If
            End If
            Return allow

        End Function

        ''' <summary>
        ''' Answers whether any of the user's roles grants permission on securityGroupGUID. API
        ''' users and an empty group get True at once. Otherwise each matching role setting is tried
        ''' in turn. An empty condition grants, and for a new item (itemID 0) so does a condition
        ''' that uses Item_ID. A condition that expands to a SELECT is collected, and any other
        ''' expanded text is evaluated as a boolean. Collected queries run together at the end, and
        ''' any non-Nothing value grants.
        ''' </summary>
        Private Function HasPermissionInternal(securityGroupGUID As String, permission As ItemPermission, boi As BusinessObjectInfo, itemID As Long, bitem As IControlDataProvider, isStatic As Boolean) As Boolean

            If IsAPIUser Then
                Return True
            End If

            If String.IsNullOrEmpty(securityGroupGUID) Then Return True

            ' Conditions are expanded through an item, and a missing or closed one is replaced by
            ' the application's start item.
            If bitem Is Nothing OrElse bitem.IsClosed Then bitem = m_Portal.Application.StartItem

            Dim rep As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
            rep("Item_ID") = itemID
            If boi IsNot Nothing Then
                rep("Item_BOID") = CStr(boi.ID)
            End If

            Dim allCondition As New HashSet(Of String)
            Dim allPermissions As New List(Of ItemPermission) From {permission}
            ' For databound business objects, Read and Create are checked together, so a role with
            ' only Create satisfies a Read request and the other way round.
            If boi IsNot Nothing AndAlso boi.Type = BusinessObjectInfo.ObjectType.Databound Then
                If permission = ItemPermission.Read Then
                    allPermissions.Add(ItemPermission.Create)
                ElseIf permission = ItemPermission.Create Then
                    allPermissions.Add(ItemPermission.Read)
                End If
            End If

            For i As Integer = 0 To m_UserRolesSecuritySettings.Count - 1
                If m_UserRolesSecuritySettings(i).m_SecurityGroupGUID = securityGroupGUID AndAlso IsInRole(m_UserRolesSecuritySettings(i).m_RoleGUID) Then
                    For Each p1 As ItemPermission In allPermissions
                        If m_UserRolesSecuritySettings(i).PermissionExists(p1) Then
                            Dim condition As String = m_UserRolesSecuritySettings(i).GetCondition(p1)
                            If condition = "" Then
                                Return True
                            Else
                                ' For a new item, a condition that depends on Item_ID cannot be
                                ' evaluated yet and counts as granted.
                                If itemID = 0 Then
                                    If HasReplacement(bitem, condition, "Item_ID") Then Return True
                                End If
                                condition = bitem.ReplaceSQL(condition, True, rep, False)
                                If condition.StartsWith("select ", StringComparison.InvariantCultureIgnoreCase) Then
                                    ' Condition erstellen und in die liste aufnehmen
                                    If isStatic Then
                                        ' In static mode the presence of a query condition is
                                        ' enough, and the query is not run.
                                        Return True
                                    End If
                                    allCondition.Add(condition)
                                Else
                                    ' Condition auswerten
                                    If TextConverter.EvalBool(TextConverter.EvalCondition(condition)) Then
                                        Return True
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next

            ' The HashSet removes duplicate queries before they go out in one GetSQLValues call;
            ' any error is traced, and the method then returns False.
            If allCondition.Any() Then
                Try
                    Dim values As Object() = bitem.GetSQLValues(allCondition.ToArray)
                    If values.Any(Function(x) x IsNot Nothing) Then Return True
                Catch ex As Exception
                    m_Portal.Trace.BW2Trace(ex, Me)
                End Try
            End If

            Return False
        End Function

        ''' <summary>
        ''' Full check, in which query conditions run against the database.
        ''' </summary>
        Public Function HasPermission(securityGroupGUID As String, permission As ItemPermission, Optional boi As BusinessObjectInfo = Nothing, Optional itemID As Long = 0, Optional bitem As IControlDataProvider = Nothing) As Boolean

            Return HasPermissionInternal(securityGroupGUID, permission, boi, itemID, bitem, False)

        End Function

        ''' <summary>
        ''' Static check: a role whose condition is a query grants without running it, so this can
        ''' return True where HasPermission would return False.
        ''' </summary>
        Public Function HasPermissionStatic(securityGroupGUID As String, key As ItemPermission, Optional boi As BusinessObjectInfo = Nothing,
                                 Optional itemID As Long = 0, Optional bitem As BusinessItem = Nothing) As Boolean

            Return HasPermissionInternal(securityGroupGUID, key, boi, itemID, bitem, True)

        End Function

        ''' <summary>
        ''' Runs action with IsSolutionDeveloper and the trusted flag raised, and so with the
        ''' API-user shortcuts in IsInRole, IsAdmin and HasPermission. Only portal administrators
        ''' may call it; anyone else gets BW2SecurityException before any flag changes.
        ''' </summary>
        Public Sub ExecuteAsSuperUser(action As System.Action)

            If Not IsPortalAdministrator Then
                Throw New BW2SecurityException("ImpersonationPermission denied")
            End If
            Dim isTrusted = m_TrustedUser
            _isSolutionDeveloper = True
            m_TrustedUser = True
            Try
                If action IsNot Nothing Then
                    action.Invoke()
                End If
            Finally
                ' The Finally restores m_TrustedUser to its earlier value even if action throws,
                ' while _isSolutionDeveloper is set to False rather than to an earlier value.
                _isSolutionDeveloper = False
                m_TrustedUser = isTrusted
            End Try
        End Sub


        ' Kein Tarif - nur E-Commerce benutzer weisen darauf hin

        Public ReadOnly Property IsAPIUser() As Boolean
            <DebuggerStepThrough()>
            Get
                ' True for users whose User_AllowAutomation column was set at the last UpdateUser,
                ' and for anyone while ExecuteAsSuperUser runs.
                Return m_TrustedUser
            End Get
        End Property

        ' Neue Version . Automatisch SSI benutzer
        Public ReadOnly Property IsServiceUser() As Boolean
            <DebuggerStepThrough()>
            Get
                ' Returns exactly the value of IsAPIUser.
                Return IsAPIUser
            End Get
        End Property


        ''' <summary>
        ''' Decodes the settings blob written by SavePlattformSettings: an Int32 count, followed by
        ''' that many name and value string pairs in BinaryReader's length-prefixed format. A
        ''' truncated blob or a duplicate name stops decoding and keeps the entries read so far. It
        ''' then applies the portal's base color.
        ''' </summary>
        Private Sub ReadPlattformSettings(ByVal settings As Object)
            m_Settings = New Hashtable
            Dim Name, Value As String
            Try
                If Not settings Is Nothing Then
                    Dim mem As New IO.MemoryStream(CType(settings, Byte()))
                    Dim reader As New IO.BinaryReader(mem)
                    Dim i As Integer
                    Dim anz As Integer
                    anz = reader.ReadInt32
                    For i = 1 To anz
                        Name = reader.ReadString
                        Value = reader.ReadString
                        m_Settings.Add(Name, Value)
                    Next
                End If
            Catch ex As Exception
                'return data as they are
            End Try


            Dim ColorName As String

            Try
                ' The base color comes from a portal registry entry. A failed read or an empty
                ' value means "Linen", and a name FromHtml cannot parse also falls back to "Linen"
                ' through the Catch below; FromHtml accepts names such as "Linen" as well as
                ' "#RRGGBB" values.
                ColorName = m_Portal.RegistryEntry("50eeb68e-fb18-44f5-8775-c2bab2eac262")
            Catch
                ColorName = ""
            End Try

            If ColorName = "" Then
                ColorName = "Linen"
            End If

            Try
                m_Portal.Application.CurrentStyle.Colors.BaseColor = ColorTranslator.FromHtml(ColorName)
            Catch
                m_Portal.Application.CurrentStyle.Colors.BaseColor = ColorTranslator.FromHtml("Linen")
            End Try

        End Sub

        ''' <summary>
        ''' Encodes m_Settings in the format ReadPlattformSettings expects and stores it for this
        ''' user through the ImageUpdate procedure, in its own transaction. Any failure is only
        ''' written to the console, so the caller sees no error.
        ''' </summary>
        Public Sub SavePlattformSettings()
            Try
                Dim mem As New IO.MemoryStream
                Dim writer As New IO.BinaryWriter(mem)
                ' The count comes first because the reader uses it to know how many pairs follow.
                writer.Write(m_Settings.Count)
                Dim entry As DictionaryEntry
                For Each entry In m_Settings
                    writer.Write(CStr(entry.Key))
                    writer.Write(CStr(entry.Value))
                Next
                Dim data As Byte() = mem.ToArray
                Using dbs As DBScript = m_Portal.Application.CreateDBScript
                    dbs.AddBeginTransaction()
                    Dim args As New List(Of KeyValuePair(Of String, Object))
                    args.Add(New KeyValuePair(Of String, Object)("Image", data))
                    args.Add(New KeyValuePair(Of String, Object)("ID", ID))
                    dbs.AddProcedureCall("ImageUpdate", "BW2_Images_User_Settings", args)
                    dbs.AddCommitAllTransactionsOnExecute()
                    dbs.Execute()
                End Using

                writer.Close()
                mem.Close()
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Portal settings apply on every computer; PortalComputer settings are stored under a key
        ''' prefixed with the local computer name.
        ''' </summary>
        Enum PlattformSettingLevel
            Portal
            PortalComputer
        End Enum

        ''' <summary>
        ''' Example: on computer PC1, "Width" at the PortalComputer level reads the key
        ''' "##PC1##Width". A missing key returns an empty string because Nothing &amp; "" gives "".
        ''' </summary>
        Public Function GetPlattformSetting(ByVal PropertyName As String, ByVal Level As PlattformSettingLevel) As String
            If Level = PlattformSettingLevel.PortalComputer Then
                PropertyName = "##" & System.Windows.Forms.SystemInformation.ComputerName & "##" & PropertyName
            End If
            Return CStr(m_Settings(PropertyName)) & ""
        End Function

        Public Sub SetPlattformSetting(ByVal PropertyName As String, ByVal Level As PlattformSettingLevel, ByVal PropertyValue As String)
            If Level = PlattformSettingLevel.PortalComputer Then
                PropertyName = "##" & System.Windows.Forms.SystemInformation.ComputerName & "##" & PropertyName
            End If
            ' Nothing is stored as an empty string. The change stays in memory until
            ' SavePlattformSettings is called.
            m_Settings(PropertyName) = If(PropertyValue, "")
        End Sub

        ''' <summary>
        ''' The setting at the portal level, the level without a computer.
        ''' </summary>
        Public Function GetPlattformSetting(ByVal PropertyName As String) As String
            Return GetPlattformSetting(PropertyName, PlattformSettingLevel.Portal)
        End Function

        Public Sub SetPlattformSetting(ByVal PropertyName As String, ByVal PropertyValue As String)
            SetPlattformSetting(PropertyName, PlattformSettingLevel.Portal, PropertyValue)
        End Sub

        ''' <summary>
        ''' Folder under the application startup path that holds this portal's object data, named
        ''' after the portal GUID.
        ''' </summary>
        Private ReadOnly Property Path() As String
            <DebuggerStepThrough()>
            Get
                Return m_Portal.Application.StartupPath & "\Data\Objects\" & m_Portal.GUID
            End Get
        End Property

        ''' <summary>
        ''' Loads the user's roles, role security settings and API flag in one script, then calls
        ''' GetUserProperties and raises SecurityChanged. m_ID must be set first, because every
        ''' query filters on ID.
        ''' </summary>
        Friend Sub UpdateUser()
            Dim rset As ResultSet
            ' A BW2Exception goes to HandleIOProblem and the whole script is retried, with no
            ' limit on attempts; any other exception leaves the method.
            Do
                Try

                    Using dbs As DBScript = m_Portal.CreateDBScript
                        dbs.Timeout += 100000
                        dbs.AddCommandTimeout(100000)
                        Dim q As String
                        Dim securityQuery As String

                        ' When the role group table exists, the roles come from role groups the
                        ' user belongs to: through an active membership row, through one of the
                        ' four custom user columns of an active group, or from a group whose ID
                        ' equals the user ID. Otherwise roles come directly from tbw2RolesUsers.
                        If m_Portal.ConfigurationInfo.GetTableByColumn("RoleGroupRole_ID") <> "" Then
                            q = "SELECT RoleGroupRole_Role_ID AS Role_ID FROM tbw2RoleGroupsRoles LEFT JOIN tbw2RoleGroupsUsers ON RoleGroupRole_RoleGroup_ID=RoleGroupUser_RoleGroup_ID AND RoleGroupUser_User_ID=" & ID & " AND RoleGroupUser_Active=1 LEFT JOIN tbw2RoleGroups ON RoleGroup_ID=RoleGroupRole_RoleGroup_ID AND RoleGroup_Active=1 AND ("

                            For k As Integer = 1 To 4
                                If k > 1 Then q += " OR "
                                q += "RoleGroup_Custom" & Format(k, "00") & "_User_ID=" & ID
                            Next

                            ' For user 15, the join condition built above ends with
                            ' RoleGroup_Custom01_User_ID=15 OR ... OR
                            ' RoleGroup_Custom04_User_ID=15.
                            q += ") WHERE (RoleGroup_ID IS NOT NULL OR RoleGroupUser_User_ID=" & ID & " OR RoleGroupRole_RoleGroup_ID=" & ID & " ) AND RoleGroupRole_Active=1"
                        Else
                            q = "SELECT RoleUser_Role_ID FROM tbw2RolesUsers WHERE RoleUser_User_ID=" & ID
                        End If

                        ' The role query returns item IDs; this select turns them into the role
                        ' GUIDs that IsInRole compares against.
                        dbs.AddSelect("userroles", "SELECT Item_Guid FROM tbw2Items WHERE Item_ID IN (" & q & ")")

                        securityQuery = "SELECT tbw2RolesSecuritySettings.*, tbw2Items_1.Item_Guid AS SecurityGroupGUID, tbw2Items_2.Item_Guid AS RoleSecurityGUID, "
                        securityQuery += "tbw2Items.Item_Guid AS RoleGUID "
                        securityQuery += "FROM tbw2RolesSecuritySettings INNER JOIN "
                        securityQuery += "tbw2Items ON tbw2RolesSecuritySettings.RoleSecurity_Role_ID = tbw2Items.Item_ID INNER JOIN "
                        securityQuery += "tbw2Items tbw2Items_1 ON tbw2RolesSecuritySettings.RoleSecurity_SecurityGroup_ID = tbw2Items_1.Item_ID INNER JOIN "
                        securityQuery += "tbw2Items tbw2Items_2 ON tbw2RolesSecuritySettings.RoleSecurity_ID = tbw2Items_2.Item_ID "
                        securityQuery += "WHERE RoleSecurity_Role_ID IN ( "
                        securityQuery += q
                        ' Besides the user's own roles, the security settings of the role with the
                        ' GUID below are always loaded. Its ID comes from the cache when it is
                        ' cached and from a subquery otherwise. HasPermissionInternal still
                        ' applies such a setting only if IsInRole passes for it.
                        securityQuery += ") OR RoleSecurity_Role_ID = "

                        Dim gr = "3e2daca3-348f-49f8-80b6-6caeffce76fe"

                        If m_Portal.Cache.IsCached(gr) Then
                            securityQuery &= m_Portal.Cache.GetCacheItem(gr).ID
                        Else
                            securityQuery += "(SELECT Item_ID FROM tbw2Items WHERE Item_Guid = '" & gr & "')"
                        End If

                        dbs.AddSelect("rolesecuritysetting", securityQuery)


                        ' Added with AddSelectIgnoreException, so a failure of this select does
                        ' not abort the script.
                        dbs.AddSelectIgnoreException("apiuser", "SELECT User_AllowAutomation FROM tbw2Users WHERE User_ID=" & ID)

                        rset = dbs.Execute
                    End Using

                Catch ex As BW2Exception
                    m_Portal.HandleIOProblem()
                    Continue Do
                End Try
                Exit Do
            Loop


            Dim roles = rset.GetTable("userroles")
            Dim rolessecurity = rset.GetTable("rolesecuritysetting")

            ' This value decides IsAPIUser, and with it the shortcuts in the role and permission
            ' checks.
            m_TrustedUser = rset.GetValue("apiuser")

            ' The existing lists are cleared and refilled rather than replaced.
            m_UserRoles.Clear()
            Dim i As Integer
            For i = 0 To roles.RowCount - 1
                m_UserRoles.Add(roles.GetValue(i, "Item_Guid"))
            Next

            m_UserRolesSecuritySettings.Clear()
            For i = 0 To rolessecurity.RowCount - 1
                Dim rs As New UserRoleSecuritySetting
                rs.m_GUID = rolessecurity.GetValue(i, "RoleSecurityGUID")
                rs.m_RoleGUID = rolessecurity.GetValue(i, "RoleGUID")
                rs.m_SecurityGroupGUID = rolessecurity.GetValue(i, "SecurityGroupGUID")
                ' Each allowed permission is stored with its condition text; HasPermissionInternal
                ' treats an empty condition as an unconditional grant.
                If rolessecurity.GetValue(i, "RoleSecurity_AllowRead") Then
                    rs.AddPermission(ItemPermission.Read, rolessecurity.GetValue(i, "RoleSecurity_AllowReadCondition"))
                End If
                If rolessecurity.GetValue(i, "RoleSecurity_AllowCreate") Then
                    rs.AddPermission(ItemPermission.Create, rolessecurity.GetValue(i, "RoleSecurity_AllowCreateCondition"))
                End If
                If rolessecurity.GetValue(i, "RoleSecurity_AllowEdit") Then
                    rs.AddPermission(ItemPermission.Edit, rolessecurity.GetValue(i, "RoleSecurity_AllowEditCondition"))
                End If
                If rolessecurity.GetValue(i, "RoleSecurity_AllowDelete") Then
                    rs.AddPermission(ItemPermission.Delete, rolessecurity.GetValue(i, "RoleSecurity_AllowDeleteCondition"))
                End If
                ' The export columns are read only if the result contains them, so schemas without
                ' RoleSecurity_AllowExport still load.
                If rolessecurity.Columns("RoleSecurity_AllowExport") Then
                    If rolessecurity.GetValue(i, "RoleSecurity_AllowExport") Then
                        rs.AddPermission(ItemPermission.Export, rolessecurity.GetValue(i, "RoleSecurity_AllowExportCondition"))
                    End If
                End If
                m_UserRolesSecuritySettings.Add(rs)
            Next

            ' Properties, platform settings, languages, teams and the read cache are refreshed
            ' here on every reload.
            GetUserProperties()

            Try
                ' Errors from listeners are swallowed so a reload always completes.
                m_Portal.RaiseSecurityChanged()
            Catch ex As Exception

            End Try

        End Sub


        ''' <summary>
        ''' Snapshot of one user item property, used for IntelliSense and for lookup by index; Value
        ''' holds the text form and stays empty for byte and binary types.
        ''' </summary>
        Friend Structure UserObjectValue
            Dim Name As String
            Dim Value As String
            Dim DataType As BusinessProperty.BusinessPropertyDataTypeEnum
        End Structure

    End Class
End Namespace
