' Portal holds the state of one server portal: the connect string, session and version counters,
' the current user, a trace and a set of caches. The constructor must run first. It chooses the
' connect string and base color, builds each helper object with a reference back to this portal,
' and then runs StartupCleanup. Item-read requests pass straight through to the User object.
' CheckDBQuote turns database size records that exceed their quotas into history messages on the
' start item's host, and Dispose releases the helpers in sequence while ignoring errors.
Imports System.Threading
Imports OblaTec.BW2Browser.Communication
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.SystemSolution
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.TimeZoneConversion
Imports OblaTec.BW2Global
Imports Nortavex
Imports BW2Language = OblaTec.BW2Browser.Communication.ClientServerProtocol.BW2Language

Partial Public Class Portal
    Implements IDisposable

    ''' <summary>
    ''' The TraceSource to write to for repacing of caches.
    ''' </summary>
    Private Shared ReadOnly tsCacheUpdate As New TraceSource("Portal.Cache.Update")

    ''' <summary>
    ''' IgnoreAssembly compares these lower-case prefixes with StartsWith against the lower-cased
    ''' file name, so "microsoft" matches "microsoft.visualbasic.dll" and any other file name that
    ''' begins with it.
    ''' </summary>
    Private Shared ReadOnly SkipExtractingAssemblyNamePrefixes As String() = New String() {"tx14", "zlib.dll", "crainiate.erm4.", "riched20.dll", "microsoft", "interop.", "axinterop.", "activereports", "grapecity", "documentformat.openxml", "actipro", "comzept", "devexpress", "mailbee", "icalvcard", "google", "newtonsoft", "renci.sshnet"}

    ''' <summary>
    ''' These flags are Shared, so one setting applies to every Portal in the process; both start
    ''' off.
    ''' </summary>
    Public Shared LogServerEvents As Boolean = False
    Public Shared LogGetTables As Boolean = False

    ''' <summary>
    ''' This is the default base color, fully opaque. The constructor uses it when the PortalInfo
    ''' color is Color.Empty.
    ''' </summary>
    Private Shared m_CustomBaseColor As System.Drawing.Color = System.Drawing.Color.FromArgb(255, 130, 160, 186)

    Private Const SystemLanguageCultureCodeCacheFormat As String = "[{Translation_CustomVarchar01}]"
    Private Const SystemLanguageLanguageNumberCacheFormat As String = "[{Translation_Code}]"

    Public Shared RoleSecuritySettingsImporter As IRoleSecuritySettingsImporter

    'Portal specific varables:
    Friend WithEvents m_App As Application
    Private m_dbhelper As New DBHelper()
    Friend m_LastRecoverDate As Date

    Private m_ImportExportBOIDs As String = ""
    Private m_ImportExportGuids As String = ""

    Private m_ConfigurationInfo As ConfigurationInfo
    Friend m_Cache As Cache

    ''' <summary>
    ''' Any code that writes m_IsImportedSolution must take this same lock, because the
    ''' IsImportedSolution getter reads the flag under it.
    ''' </summary>
    Private ReadOnly isImportedSolutionLocker As New Object
    Private m_IsImportedSolution As Boolean = False

    Friend m_TranslationCache As TranslationCache
    Friend m_ImageCache As ImageCache
    Friend m_TextElementCache As TextElementCache
    Friend m_GridItemRuleCache As ItemRuleCache
    Friend m_GanttItemRuleCache As ItemRuleCache
    Friend m_DefaultValueCache As DefaultValueCache

    Private m_TimezoneConversion As TimeZoneConverter
    Friend m_Guid As String = ""
    Friend m_Name As String = ""
    Friend m_Description As String = ""
    Private m_StartBusinessObjectGUID As String = ""
    Private m_IncomingCallBusinessObjectGUID As String = ""
    Private m_OutgoingCallBusinessObjectGUID As String = ""
    Private m_EmailBusinessObjectGUID As String = ""

    Friend m_ConnectionType As Type
    Friend m_CertificateConnectionType As Type

    Friend m_SessionGuid As String = New System.Guid().ToString
    Friend m_SessionID As Long = 0
    ''' <summary>
    ''' Both versions start at Long.MinValue, so any version the server reports compares greater.
    ''' </summary>
    Friend m_BOVersion As Long = Long.MinValue
    Friend m_CacheVersion As Long = Long.MinValue
    Friend m_SendID As Integer = 0
    Friend m_ConnectString As String = ""
    ''' <summary>
    ''' New Byte(0) {} creates an array with one element, not an empty array.
    ''' </summary>
    Friend m_Key() As Byte = New Byte(0) {}
    Friend m_ServerVersion As Integer = 0
    Friend m_Patterns As PatternInfos
    Friend m_ServerSessionVariables As New Hashtable
    Friend m_User As User
    Friend m_Trace As Trace
    Friend m_BaseColor As System.Drawing.Color
    Friend m_TrustedAssemblies As New Hashtable()
    Friend m_DynamicTrustedAssemblies As New Hashtable()

    ''' <summary>
    ''' This flag starts as True, so a new portal counts as logging in until something clears it.
    ''' </summary>
    Friend m_loggingIn As Boolean = True
    Private m_HotKeyCache As New HotKeyCache
    ''' <summary>
    ''' Holds the session/user overrides.
    ''' </summary>
    Private m_OverrideCache As New OverrideCache
    ''' <summary>
    ''' Holds the BusinessObjectGroupMembers.
    ''' </summary>
    Private m_BusinessObjectGroupMemberCache As New BusinessObjectGroupMemberCache
    Friend m_BOIDCache As New Hashtable
    Private m_GUIDCache As New Hashtable
    Private m_GUID2IDCache As New Hashtable

    Private m_fileServer As FileServer
    Private m_AsyncGetTableProvider As AsyncGetTableProvider

    Public Event DesignStyleChanged As DesignStyleChangedEventHandler
    Public Event LanguageChanged As LanguageChangedEventHandler
    Public Event TranslationChanged As TranslationChangedEventHandler
    Public Event ServerEvent As ServerEventEventHandler
    Public Event ServerEventUpdateComplete As ServerEventUpdateCompleteEventHandler
    Public Event ItemReadChanged As ItemReadChangedEventHandler
    Public Event SecurityChanged As SecurityChangedEventHandler
    Public Event GlobalEvent As GlobalEventEventHandler

    ''' <summary>
    ''' Each service is resolved from ContainerFactory on first access to its property and reused
    ''' afterwards. Lazy's default mode lets only one thread create the value.
    ''' </summary>
    Private ReadOnly serverEventServiceLazy As New Lazy(Of IServerEventService)(Function() ContainerFactory.GetItem(Of IServerEventService)(Nothing))
    Private ReadOnly businessItemTextServiceLazy As New Lazy(Of IBusinessItemTextService)(Function() ContainerFactory.GetItem(Of IBusinessItemTextService)(Nothing))

    Friend m_OverrideSecGroups As New Hashtable
    Private m_businessitemPlugins As New SortedList
    Private m_serverdate As Date = Date.MinValue
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, and WithEvents lets handlers attach to
    ''' it with Handles.
    ''' </summary>
    Private WithEvents m_RefreshServerDateTimer As New System.Windows.Forms.Timer
    Private m_hasImpersonation As Boolean = False
    Private m_userContexts As New Hashtable
    Private m_userThreads As New Hashtable
    Private ServerPushEnabled As Boolean = True
    Friend LastServerEventID As Long = Long.MinValue
    Private m_serverpushThread As Thread
    Private m_LocalEvents As New ArrayList
    Private m_LocalEventsThread As Thread
    Private m_lockedItems As New Hashtable
    Private m_UpdateLockState As Boolean = True
    Friend m_htRegCache As New Hashtable

    ''' <summary>
    ''' The quota comes from a user registry entry with a default of 0, so a quota of zero or less
    ''' skips the whole check.
    ''' </summary>
    Friend Sub CheckDBQuote()
        Dim quota As Integer = CInt(GetUserRegistryEntryValue("7de0be7d-62c7-4c3e-af4a-219dcdc0bf7e", 0))
        If quota > 0 Then
            ' The first SELECT covers the portal-wide row, where DBLength_Item_ID is NULL. It
            ' compares the length in thousands with the registry quota: for a quota of 500 and a
            ' length of 600000, 600 > 500 returns the row with DBQuota 500.
            Dim sql As String = "SELECT DBLength_Item_ID, DBLength_Key, DBLength_Length, " & quota & " AS DBQuota FROM twofDBLengths" & vbCrLf &
                "WHERE DBLength_Item_ID IS NULL AND DBLength_Length / 1000 > " & quota & vbCrLf &
                "UNION" & vbCrLf
            ' Both branches use the current user's own Personnel quotas, one for activities and
            ' one for documents. A quota of 0 is excluded, so it means no limit.
            sql = sql & "SELECT DBLength_Item_ID, DBLength_Key, DBLength_Length, Personnel_ActivitiesQuota AS DBQuota FROM twofDBLengths" & vbCrLf &
                "JOIN terpPersonnels ON Personnel_ID = DBLength_Item_ID" & vbCrLf &
                "WHERE DBLength_Item_ID = " & User.ID & " AND DBLength_Length / 1000 > Personnel_ActivitiesQuota AND Personnel_ActivitiesQuota <> 0 AND  DBLength_Key = " & CInt(UserDBQuotaTypes.Activities) & vbCrLf &
                "UNION" & vbCrLf &
                "SELECT DBLength_Item_ID, DBLength_Key, DBLength_Length, Personnel_DocumentsQuota AS DBQuota FROM twofDBLengths" & vbCrLf &
                "JOIN terpPersonnels ON Personnel_ID = DBLength_Item_ID" & vbCrLf &
                "WHERE DBLength_Item_ID = " & User.ID & " AND DBLength_Length / 1000 > Personnel_DocumentsQuota AND Personnel_DocumentsQuota <> 0 AND  DBLength_Key = " & CInt(UserDBQuotaTypes.Documents) & vbCrLf &
                "UNION" & vbCrLf
            ' Team rows use >= while the other branches use >. A team exactly at its activities
            ' quota is reported, but the portal and users must go over theirs.
            sql &= "SELECT DBLength_Item_ID, DBLength_Key, DBLength_Length, Team_ActivitiesQuota AS DBQuota FROM twofDBLengths" & vbCrLf &
                "JOIN terpTeams ON Team_ID = DBLength_Item_ID" & vbCrLf &
                "WHERE DBLength_Length / 1000 >= Team_ActivitiesQuota AND Team_ActivitiesQuota <> 0"
            ' Non-admins see only teams where Team_Personnel_ID is their own ID. Admins see every
            ' team that is over quota.
            If Not User.IsAdmin Then
                sql = sql & " AND Team_ID IN (SELECT Team_ID FROM terpTeams WHERE Team_Personnel_ID = " & User.ID & ")"
            End If
            ' When the result is Nothing or has no rows, no message is added.
            Dim table As Table = GetTableNoCacheUpdate(sql)
            If table IsNot Nothing AndAlso table.RowCount > 0 Then
                Dim host As FormHost = Me.Application.StartItem.Host
                For row As Integer = 0 To table.RowCount - 1
                    Dim itemId As Long = CLng(table.GetValue(row, "DBLength_Item_ID"))
                    Dim quotaType As UserDBQuotaTypes = CType(table.GetValue(row, "DBLength_Key"), UserDBQuotaTypes)
                    Dim dbQuota As Integer = CInt(table.GetValue(row, "DBQuota"))
                    ' CInt followed by division by 1000 gives a Double, so a length of 600500
                    ' becomes 600.5 in the message.
                    Dim length As Double = CInt(table.GetValue(row, "DBLength_Length")) / 1000
                    ' Rows are routed by item ID: the current user's ID gives a personal message,
                    ' any other non-zero ID is treated as a team, and 0 gives the portal-wide
                    ' message.
                    If itemId = User.ID Then
                        Dim captionKey As String = Nothing
                        If quotaType = UserDBQuotaTypes.Activities Then
                            captionKey = "UserDBQuotaActivitiesOverMax"
                        ElseIf quotaType = UserDBQuotaTypes.Documents Then
                            captionKey = "UserDBQuotaDocumentsOverMax"
                        Else
                            ' The throw ends the loop, so no later rows produce messages.
                            Throw New Exception(String.Format("Invalid user db length type. Allowed are activity and document quotas. Found: {0}", quotaType))
                        End If
                        Dim message As String = Me.Application.StartItem.GetCaptionByKey(captionKey)
                        ' The caption receives the quota as {0} and the length as {1}. The team
                        ' caption below receives the team name as {0}, then the quota and the
                        ' length.
                        message = String.Format(message, dbQuota, length)
                        host.AddHistoryEntry(captionKey, message, "msgbox1", 0, "", False, 0, 0)
                    ElseIf itemId <> 0 Then
                        Dim teamName As String = Me.Application.Portal.Cache.GetItemTextMedium(itemId)
                        Dim teamMessage As String = Me.Application.StartItem.GetCaptionByKey("TeamDBQuotaActivitiesOverMax")
                        teamMessage = String.Format(teamMessage, teamName, dbQuota, length)
                        host.AddHistoryEntry("TeamDBQuotaActivitiesOverMax", teamMessage, "msgbox1", 0, "", False, 0, 0)
                    Else
                        Dim portalMessage As String = Me.Application.StartItem.GetCaptionByKey("PortalDBQuoteOverMax")
                        portalMessage = String.Format(portalMessage, dbQuota, length)
                        host.AddHistoryEntry("PortalDBQuoteOverMax", portalMessage, "msgbox1", 0, "", False, 0, 0)
                    End If
                Next
            End If
        End If
    End Sub

    Public Shared ReadOnly Property CurrentInstance() As Portal
        Get
            ' Nothing while no application runs (e.g. a table read by a tool).
            Return OblaTec.BW2Browser.Application.ms_Instance?.Portal
        End Get
    End Property

    Public ReadOnly Property BusinessItemTextService() As IBusinessItemTextService
        Get
            Return businessItemTextServiceLazy.Value
        End Get
    End Property

    Public ReadOnly Property IsImportedSolution() As Boolean
        Get
            SyncLock isImportedSolutionLocker
                Return m_IsImportedSolution
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' The integration counts as active whenever this registry entry holds any non-empty value.
    ''' </summary>
    Public ReadOnly Property IsvNextIntegrationActive() As Boolean
        Get
            Return Not String.IsNullOrEmpty(RegistryEntry("b821e78d-835f-4003-b0f5-1d9542f35da8"))
        End Get
    End Property

    ''' <summary>
    ''' A non-empty failover string replaces the configured connect string, and the result is
    ''' normalized only when it is not empty.
    ''' </summary>
    Friend Sub New(ByVal App As Application, ByVal portalinfo As Portals.PortalInfo, Optional ByVal FailOverConnectString As String = "")
        m_ConnectString = portalinfo.m_ConnectString
        If FailOverConnectString <> "" Then
            m_ConnectString = FailOverConnectString
        End If
        If m_ConnectString <> "" Then
            m_ConnectString = Portals.NormalizeURL(m_ConnectString)
        End If
        m_BaseColor = m_CustomBaseColor
        If portalinfo.m_BaseColor <> System.Drawing.Color.Empty Then
            m_BaseColor = portalinfo.m_BaseColor
        End If
        m_Guid = portalinfo.m_Guid
        m_Name = portalinfo.m_Name
        ' This writes to the application's shared table, so the most recently constructed portal
        ' decides the UseProxy setting.
        App.SharedHashTable("Settings.UseProxy") = portalinfo.m_UseProxy
        m_App = App
        ' The helpers are created after m_App is assigned and each one receives this portal.
        ' StartupCleanup runs last, once all of them exist.
        m_User = New User(Me)
        m_Trace = New Trace(Me)
        m_ConfigurationInfo = New ConfigurationInfo(Me)
        m_Cache = New Cache(Me)
        m_TranslationCache = New TranslationCache(Me)
        m_ImageCache = New ImageCache(Me)
        m_TextElementCache = New TextElementCache(Me)
        ' The two rule caches differ only in the identifier string passed to them.
        m_GridItemRuleCache = New ItemRuleCache(Me, "4638ce5b-d98f-40ac-9b32-587ba981ccee")
        m_GanttItemRuleCache = New ItemRuleCache(Me, "c7059b3a-384f-403d-af14-7dc5d08092da")
        m_DefaultValueCache = New DefaultValueCache(Me)
        m_Patterns = New PatternInfos(Me)
        StartupCleanup()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' With On Error Resume Next, a failing step does not stop the steps after it. On a second
        ' call, fields that are already Nothing raise errors that are silently skipped.
        On Error Resume Next
        m_fileServer = Nothing
        m_RefreshServerDateTimer.Dispose()
        m_User = Nothing
        m_Trace.Close()
        m_Trace = Nothing
        m_ImageCache.Dispose()
        m_ImageCache = Nothing
        m_Cache.Dispose()
        m_Cache = Nothing
        m_TranslationCache.Dispose()
        m_TranslationCache = Nothing
        m_App = Nothing
        ' m_ConfigurationInfo is disposed but, unlike the other fields, not set to Nothing.
        m_ConfigurationInfo.Dispose()
    End Sub

    ''' <summary>
    ''' Returns True when the file should be skipped. For example, "Newtonsoft.Json.dll" becomes
    ''' "newtonsoft.json.dll" and matches a prefix, so it returns True, while "custom.dll" returns
    ''' False.
    ''' </summary>
    Friend Shared Function IgnoreAssembly(ByVal FileName As String) As Boolean
        Try
            ' If the path is invalid, the FileInfo constructor throws, and the Catch treats that
            ' file as ignored.
            Dim fileInfo As New System.IO.FileInfo(FileName)
            Dim lowerName As String = fileInfo.Name.ToLower(Globalization.CultureInfo.InvariantCulture)
            ' This check must come before the .exe test, because bw2browser.exe is the only
            ' executable that is kept.
            If lowerName = "bw2browser.exe" Then
                Return False
            End If
            If lowerName.EndsWith(".exe") Then
                Return True
            End If
            If SkipExtractingAssemblyNamePrefixes.Any(Function(prefix) lowerName.StartsWith(prefix)) Then
                Return True
            End If
        Catch ex As Exception
            Return True
        End Try
        Return False
    End Function

    ''' <summary>
    ''' As the Default property, this lets callers write portal(itemId). The getter forwards every
    ''' ID, but the setter ignores ID 0.
    ''' </summary>
    Default Public Property IsItemRead(ByVal ItemID As Long) As Boolean
        Get
            Return User.IsItemRead(ItemID)
        End Get
        Set(ByVal value As Boolean)
            If ItemID <> 0 Then
                User.IsItemRead(ItemID) = value
            End If
        End Set
    End Property

    Public Sub SetItemsRead(ByVal ItemIDs As Long(), ByVal value As Boolean)
        ' An empty array is not forwarded, but a Nothing array fails on .Length.
        If ItemIDs.Length <> 0 Then
            User.SetItemsRead(ItemIDs, value)
        End If
    End Sub

    ''' <summary>
    ''' This overload and the GUID overload below pass every argument to User unchanged. userId
    ''' defaults to 0 and isRead defaults to True.
    ''' </summary>
    Public Sub SetItemRead(ByVal dbs As DBScript, ByVal itemId As Long, ByVal itemBoid As Long, Optional ByVal userId As Long = 0, Optional ByVal isRead As Boolean = True)
        User.SetItemRead(dbs, itemId, itemBoid, userId, isRead)
    End Sub

    Public Sub SetItemRead(ByVal dbs As DBScript, ByVal itemGuid As String, ByVal itemBoid As Long, Optional ByVal userId As Long = 0, Optional ByVal isRead As Boolean = True)
        User.SetItemRead(dbs, itemGuid, itemBoid, userId, isRead)
    End Sub

    Private Sub InitConnection(ByVal url As String)
        If String.IsNullOrEmpty(url) Then
            Throw New PelriVexException("Cannot initialize connection with an empty url", "")
        End If
        ' Type.GetType with a name that is not assembly-qualified searches only the calling
        ' assembly and mscorlib. If that fails, the type is looked up in the application's
        ' ConnectionTypes table.
        Dim connectionTypeName As String = "OblaTec.BW2Browser.Communication.HttpClientConnection"
        m_ConnectionType = Type.GetType(connectionTypeName)
        If m_ConnectionType Is Nothing Then
            m_ConnectionType = Me.Application.ConnectionTypes(connectionTypeName)
        End If
        ' The plain connection type is required and its absence throws. The certificate type is
        ' optional and may stay Nothing.
        If m_ConnectionType Is Nothing Then
            Throw New PelriVexException("Could not load Connection class " & connectionTypeName, "")
        End If
        Dim certificateConnectionTypeName As String = "OblaTec.BW2Browser.Communication.CertificateHttpClientConnection"
        m_CertificateConnectionType = Type.GetType(certificateConnectionTypeName)
        If m_CertificateConnectionType Is Nothing Then
            m_CertificateConnectionType = Me.Application.ConnectionTypes(certificateConnectionTypeName)
        End If
        ' The URL is stored only after the required type resolves, so a failure leaves the
        ' previous connect string in place. It is stored as given, without the normalization the
        ' constructor applies.
        m_ConnectString = url
    End Sub

End Class
