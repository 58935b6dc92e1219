' Holds the portal's cache loading, events, server time, paths, user and impersonation state.
' ReloadAllCachedData and OnLanguageChanged replace the cache objects while holding the
' Application lock, then fill them from the database in order. The cache properties at the end of
' the file return whatever instance was built last. The User property and the impersonation
' methods share m_userThreads (thread to user ID), m_userContexts (user ID to context) and the
' m_hasImpersonation flag. They lock m_userContexts, and take the Application lock first when both
' are needed.
Imports System.IO
Imports Microsoft.Win32
Imports System.Web
Imports OblaTec.BW2Global

Partial Public Class Portal
    Implements IDisposable

#Region "Portal init"

    ''' <summary>
    ''' Runs under the Application lock so no other reload or language change can swap caches
    ''' halfway through. Old caches are disposed and new ones are built before LoadCacheBasedData,
    ''' which runs against the fresh instances. The image cache is cleared in place rather than
    ''' replaced, so existing references to it stay valid.
    ''' </summary>
    Public Sub ReloadAllCachedData(ByVal prog As IProgressBarProvider)
        SyncLock Me.Application
            Me.m_Patterns.Dispose()
            Me.m_ConfigurationInfo.Dispose()
            Me.m_Cache.Dispose()
            Me.m_TranslationCache.Dispose()
            Me.m_ImageCache.Clear()

            Me.m_ConfigurationInfo = New Infos.ConfigurationInfo(Me)
            Me.m_Cache = New Cache(Me)
            Me.m_TranslationCache = New TranslationCache(Me)
            Me.m_TextElementCache = New TextElementCache(Me)
            ' Each rule cache is keyed by a fixed item GUID; the grid and Gantt caches differ only
            ' in that key.
            Me.m_GridItemRuleCache = New ItemRuleCache(Me, "4638ce5b-d98f-40ac-9b32-587ba981ccee")
            Me.m_GanttItemRuleCache = New ItemRuleCache(Me, "c7059b3a-384f-403d-af14-7dc5d08092da")
            Me.m_DefaultValueCache = New DefaultValueCache(Me)
            Me.m_Patterns = New Infos.PatternInfos(Me)

            Me.LoadCacheBasedData()

            Dim ConfigTable As Tools.Table
            Try
                Me.m_ConfigurationInfo.Fill()
                Using s As New Database.DBScript(Me)
                    With s
                        ' Adds 30000 to the script's default timeout, because this batch runs on a
                        ' full reload.
                        .Timeout += 30000
                        ' Turns off automatic cache updates so this query does not act on the
                        ' caches while they are still being rebuilt.
                        .AutomaticCacheUpdate = False
                        .AddSelect("portalinfo", "SELECT * FROM tbw2PortalInfo")

                        Dim q As String
                        q = "SELECT Item_ID, Item_Guid FROM tbw2Items WHERE Item_Guid IN ( "
                        q &= "'6757bd16-bb73-4418-96b9-0371e087edee' , " 'Change Warning Dialog
                        q &= "'fdd6c153-1360-46b2-b4cf-6d31648c4f6c' , " 'Purge Process context
                        q &= "'957f6f11-c47e-4237-aab4-8cf31318fd22' , " 'Archive Process Context
                        q &= "'3231470f-6b50-41a5-827b-26280d49c25d' )" 'Backup Database Context
                        .AddSelect("businessids", q)

                        ' Both selects run in one Execute call, and each result is then read back
                        ' by the name given in AddSelect.
                        Dim ctx = .Execute()
                        Dim businessIDTable = ctx.GetTable("businessids")

                        For i As Integer = 0 To businessIDTable.RowCount - 1
                            ' Column 1 is Item_GUID and column 0 is Item_ID, so the map goes from
                            ' GUID to numeric ID. Only the GUIDs listed in the query that exist in
                            ' tbw2Items get an entry.
                            Me.m_ConfigurationInfo.m_BusinessIDs.Add(CStr(businessIDTable.GetValue(i, 1)), CLng(businessIDTable.GetValue(i, 0)))
                        Next

                        ConfigTable = ctx.GetTable("portalinfo")
                    End With
                End Using

                ' Reads row 0, so tbw2PortalInfo must contain at least one row.
                Me.m_StartBusinessObjectGUID = CStr(ConfigTable.GetValue(0, "PortalInfo_StartBusinessObject_Guid"))

                ' Only the start object is required; a blank value aborts the reload through the
                ' outer Catch, which traces and rethrows.
                If Me.m_StartBusinessObjectGUID = "" Then Throw New InvalidOperationException("Portal startup object is not defined. Check PortalInfo_StartBusinessObject_Guid in tbw2PortalInfo")

                ' The empty Catch lets a missing column pass without error, and the default GUID
                ' below is then used. A blank column value also falls back to that default.
                Try
                    Me.m_IncomingCallBusinessObjectGUID = CStr(ConfigTable.GetValue(0, "PortalInfo_IncomingCallBusinessObject_Guid"))
                Catch
                End Try
                If Me.m_IncomingCallBusinessObjectGUID = "" Then Me.m_IncomingCallBusinessObjectGUID = "52f9eef0-e028-4d42-b445-b71c472cd93e"

                Try
                    Me.m_OutgoingCallBusinessObjectGUID = CStr(ConfigTable.GetValue(0, "PortalInfo_OutgoingCallBusinessObject_Guid"))
                Catch
                End Try
                If Me.m_OutgoingCallBusinessObjectGUID = "" Then Me.m_OutgoingCallBusinessObjectGUID = "d8a81ee3-815e-44a4-9126-3ae61d77acc1"

                ' Unlike the call objects, the email object has no fallback, so it stays blank or
                ' unset when the column is missing or empty.
                Try
                    Me.m_EmailBusinessObjectGUID = CStr(ConfigTable.GetValue(0, "PortalInfo_EmailBusinessObject_Guid"))
                Catch
                End Try

            Catch ex As Exception
                Me.m_Trace.BW2Trace(ex, Me)
                Throw
            End Try

            Me.m_TranslationCache.SetTempCurrentCaptions()

            ' Takes the cache version once so UpdateBO and UpdateCache both work from the same
            ' starting point.
            Dim v = Me.Cache.MaxVersion

            Me.UpdateBO(prog, v)
            Me.UpdateCache(prog, v)
            Me.UpdateUser()

            Me.Application.FileManager.InitBlockedTypes(Long.MinValue)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Rebuilds only the caches that depend on language; configuration and patterns are kept.
    ''' MaxVersion is read into v and then set to -1. UpdateBO still gets the old version, while
    ''' UpdateCache gets -1. LanguageChanged is raised after the lock is released, so handlers do
    ''' not run while holding the Application lock.
    ''' </summary>
    Friend Sub OnLanguageChanged()
        Dim v As Long
        SyncLock Me.Application
            Me.m_Cache.Dispose()
            Me.m_TranslationCache.Dispose()
            Me.m_Cache = New Cache(Me)
            Me.m_TranslationCache = New TranslationCache(Me)
            Me.m_TextElementCache = New TextElementCache(Me)
            Me.m_GridItemRuleCache = New ItemRuleCache(Me, "4638ce5b-d98f-40ac-9b32-587ba981ccee")
            Me.m_GanttItemRuleCache = New ItemRuleCache(Me, "c7059b3a-384f-403d-af14-7dc5d08092da")
            Me.m_DefaultValueCache = New DefaultValueCache(Me)
            Me.m_TranslationCache.SetTempCurrentCaptions()
            v = Me.Cache.MaxVersion
            Me.Cache.MaxVersion = -1

            Me.UpdateBO(Me.Application.ProgressBarProvider, v)
            Me.UpdateCache(Me.Application.ProgressBarProvider, -1)
            Me.UpdateUser()
        End SyncLock
        RaiseEvent LanguageChanged()
    End Sub
    Public Sub RaiseSecurityChanged()
        RaiseEvent SecurityChanged()
    End Sub
    ''' <summary>
    ''' A failing handler is traced and swallowed so the caller carries on; the same applies to
    ''' RaiseServerEventUpdateComplete.
    ''' </summary>
    Friend Sub RaiseItemReadChanged(ByVal ID As Long)
        Try
            RaiseEvent ItemReadChanged(ID)
        Catch ex As Exception
            Trace.BW2Trace(ex, Me)
        End Try
    End Sub
    Friend Sub RaiseServerEventUpdateComplete()
        Try
            RaiseEvent ServerEventUpdateComplete()
        Catch ex As Exception
            Trace.BW2Trace(ex, Me)
        End Try
    End Sub
    Public Sub RaiseDesignStyleChanged()
    End Sub
    ''' <summary>
    ''' Handlers run synchronously and can set e.Result; the value left after the last handler is
    ''' returned.
    ''' </summary>
    Public Function RaiseGlobalEvent(ByVal e As BW2GlobalEvent) As Object
        RaiseEvent GlobalEvent(e)
        Return e.Result
    End Function

    Friend Sub RaiseTranslationChanged(ByVal ID As Long, ByVal Key As String)
        RaiseEvent TranslationChanged(ID, Key)
    End Sub

#End Region

#Region "Constants"

    ''' <summary>
    ''' Deletes files in Imports\Assemblies whose names start with "import_" and end in ".dll". The
    ''' ending check is case-sensitive, so ".DLL" files are kept. If one file fails to delete, the
    ''' error is traced and the loop goes on. DirectoryNotFoundException is ignored because the
    ''' folder can disappear between the Exists check and GetFiles.
    ''' </summary>
    Private Sub StartupCleanup()
        If Directory.Exists(Me.Application.StartupPath & "\Imports\Assemblies") = True Then
            Try
                'clean assembly folder unused import assemblies
                Dim dll As String
                For Each dll In Directory.GetFiles(Me.Application.StartupPath & "\Imports\Assemblies")
                    If dll.EndsWith(".dll") = True AndAlso (New FileInfo(dll).Name.StartsWith("import_")) Then
                        Try
                            File.Delete(dll)
                        Catch ex As Exception
                            Me.Trace.BW2Trace(ex, Me)
                        End Try
                    End If
                Next
            Catch ex As System.IO.DirectoryNotFoundException
            Catch ex As Exception
                Me.Trace.BW2Trace(ex, Me)
            End Try
        End If
    End Sub


#End Region

    ''' <summary>
    ''' Builds a one-line log description. Long.MaxValue and Long.MinValue mark a wildcard, and a BO
    ''' or source of 0 is left out. Example: item 42 is cached as "Order", the BO is 0 and the
    ''' source is Long.MinValue, giving "ServerEvent &lt;type&gt; for 42 'Order' from {unknown}".
    ''' The item is looked up in the cache before the wildcard test; for the source, the wildcard
    ''' test comes first.
    ''' </summary>
    Public Function ServerEventToString(ByVal se As ServerEvent) As String
        Dim ret As String = "ServerEvent " & CType(se.ServerEvent_Type_ID, ServerEventEnum).ToString

        ret &= " for "
        If Me.Cache.CacheExists(se.ServerEvent_Item_ID) Then
            ret &= se.ServerEvent_Item_ID & " '" & Me.Cache.GetItemTextMedium(se.ServerEvent_Item_ID) & "'"
        ElseIf se.ServerEvent_Item_ID = Long.MaxValue OrElse se.ServerEvent_Item_ID = Long.MinValue Then
            ret &= "{any item}"
        Else
            ret &= se.ServerEvent_Item_ID
        End If

        If se.ServerEvent_Item_BOID = Long.MaxValue OrElse se.ServerEvent_Item_BOID = Long.MinValue Then
            ret &= " [{any BO}]"
        ElseIf se.ServerEvent_Item_BOID <> 0 Then
            ret &= " [" & Me.Cache.GetItemTextMedium(se.ServerEvent_Item_BOID) & "]"
        End If

        If se.ServerEvent_Source_ID = Long.MaxValue OrElse se.ServerEvent_Source_ID = Long.MinValue Then
            ret &= " from {unknown}"
        ElseIf Me.Cache.CacheExists(se.ServerEvent_Source_ID) Then
            ret &= " from " & se.ServerEvent_Source_ID & " '" & Me.Cache.GetItemTextMedium(se.ServerEvent_Source_ID) & "'"
        ElseIf (se.ServerEvent_Source_ID <> 0) Then
            ret &= " from " & se.ServerEvent_Source_ID
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Clearing the cached value makes the next ServerDate read query the database again.
    ''' </summary>
    Private Sub m_RefreshServerDateTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_RefreshServerDateTimer.Tick
        Me.m_serverdate = Date.MinValue
    End Sub
    ''' <summary>
    ''' Caches the database server time and refreshes it no sooner than 60000 ms after the last
    ''' query. The timer is restarted on each fetch, so the interval counts from that fetch. If the
    ''' query fails, local time is returned and the cache stays empty, so the next read retries.
    ''' </summary>
    Public ReadOnly Property ServerDate() As Date
        Get
            If m_serverdate = Date.MinValue Then
                Try
                    m_RefreshServerDateTimer.Stop()
                    m_RefreshServerDateTimer.Interval = 60000
                    m_RefreshServerDateTimer.Enabled = True

                    m_serverdate = CType(GetSQLValue("SELECT getdate() as CurrDat"), Date)
                Catch ex As Exception
                    m_serverdate = Date.MinValue
                    Return DateTime.Now
                End Try
            End If
            Return m_serverdate
        End Get
    End Property

#Region "Properties"

    ''' <summary>
    ''' Returns the connect string the portal was opened with.
    ''' </summary>
    Public ReadOnly Property TunnelURL() As String
        Get
            Return m_ConnectString
        End Get
    End Property

    Public ReadOnly Property SessionID() As Long
        Get
            Return m_SessionID
        End Get
    End Property

    Public ReadOnly Property SessionGuid() As String
        Get
            Return m_SessionGuid
        End Get
    End Property

    Friend ReadOnly Property ServerVersion() As Integer
        Get
            Return m_ServerVersion
        End Get
    End Property

    Public ReadOnly Property Trace() As OblaTec.BW2Browser.Tools.Trace
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return Me.m_Trace
        End Get
    End Property

    Public ReadOnly Property PortalPath() As String
        <System.Diagnostics.DebuggerStepThrough()> Get
            ' Assumes DataPath ends with a separator; gives DataPath\Objects\<portal guid>\.
            Return m_App.DataPath & "Objects\" & Me.m_Guid & "\"
        End Get
    End Property

    Public ReadOnly Property UserPath() As String
        <System.Diagnostics.DebuggerStepThrough()> Get
            ' Uses the real user's name, lowercased in the invariant culture. An impersonating
            ' thread therefore still uses the logged-in user's folder, and a change in name casing
            ' does not change the path.
            Return PortalPath & "Users\" & RealUser.Name.ToLower(System.Globalization.CultureInfo.InvariantCulture) & "\"
        End Get
    End Property

    Public ReadOnly Property TempPath() As String
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return UserPath & "Temp\"
        End Get
    End Property

    Public ReadOnly Property ConfigurationInfo() As Infos.ConfigurationInfo
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return m_ConfigurationInfo
        End Get
    End Property

    Public ReadOnly Property PatternInfos() As Infos.PatternInfos
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return m_Patterns
        End Get
    End Property

    Public ReadOnly Property Name() As String
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property GUID() As String
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return m_Guid
        End Get
    End Property

    Public ReadOnly Property StartBusinessObjectGUID() As String
        Get
            Return Me.m_StartBusinessObjectGUID
        End Get
    End Property

    Public ReadOnly Property IncomingCallBusinessObjectGUID() As String
        Get
            Return Me.m_IncomingCallBusinessObjectGUID
        End Get
    End Property

    Public ReadOnly Property OutgoingCallBusinessObjectGUID() As String
        Get
            Return Me.m_OutgoingCallBusinessObjectGUID
        End Get
    End Property

    Public ReadOnly Property EmailBusinessObjectGUID() As String
        Get
            Return Me.m_EmailBusinessObjectGUID
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return m_Description
        End Get
    End Property

    Public ReadOnly Property Application() As Application
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return m_App
        End Get
    End Property

    Public ReadOnly Property DBHelper() As DBHelper
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return m_dbhelper
        End Get
    End Property

    ''' <summary>
    ''' When impersonation is active, looks up the current thread's user ID. The non-generic table
    ''' returns Nothing for a thread it does not hold, which converts to 0. A nonzero ID returns
    ''' that context's user; 0 falls through to the logged-in user.
    ''' </summary>
    Public ReadOnly Property User() As OblaTec.BW2Browser.Infos.User
        <System.Diagnostics.DebuggerStepThrough()> Get
            If Me.m_hasImpersonation Then
                SyncLock m_userContexts
                    Dim current As Threading.Thread = Threading.Thread.CurrentThread
                    Dim uid As Long = Me.m_userThreads(current)

                    If uid Then
                        Return CType(Me.m_userContexts(uid), ImpersonationContext).m_User
                    End If
                End SyncLock
            End If
            Return m_user
        End Get
    End Property

    ''' <summary>
    ''' Always the logged-in user, whatever impersonation is in effect on the current thread.
    ''' </summary>
    Public ReadOnly Property RealUser() As OblaTec.BW2Browser.Infos.User
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return m_user
        End Get
    End Property

#End Region

#Region "Impersonation"

    ''' <summary>
    ''' Permission is checked against the logged-in user. A context is removed only if no thread is
    ''' currently mapped to that user, so active impersonations keep their context. The user's
    ''' registry cache entry is dropped in either case. Locks are taken in the same order as in
    ''' SetImpersonation, Application then m_userContexts.
    ''' </summary>
    Public Sub RemoveImpersonationUserContext(ByVal userID As Long)
        If (m_User.IsAPIUser OrElse m_User.IsSolutionDeveloper) = False Then
            Throw New BW2SecurityException("ImpersonationPermission denied")
        End If
        If userID <> m_user.ID Then
            SyncLock Me.Application
                SyncLock Me.m_userContexts
                    If Me.m_userContexts.ContainsKey(userID) AndAlso Me.m_userThreads.ContainsValue(userID) = False Then
                        Me.m_userContexts.Remove(userID)
                    End If
                End SyncLock
            End SyncLock

            Dim cachekey As String = "8282724a-202c-46f2-a004-e62514a93dee." & userID
            If Me.m_htRegCache.ContainsKey(cachekey) Then
                'delete the item from register if it is there
                Me.m_htRegCache.Remove(cachekey)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns silently for users without permission, unlike Set and Remove, which throw. This
    ''' removes the current thread's mapping and also prunes threads that have ended without
    ''' releasing. The contexts themselves are kept for reuse.
    ''' </summary>
    Public Sub ReleaseImpersonation()
        If (m_User.IsAPIUser OrElse m_User.IsSolutionDeveloper) = False Then
            Exit Sub
        End If

        'Threading operations are handled by synclock this
        SyncLock Me.m_userContexts
            Dim current As Threading.Thread = Threading.Thread.CurrentThread
            Dim uid As Long = Me.m_userThreads(current)

            Me.m_userThreads.Remove(current)

            ' Dead threads are collected first and removed after the loop, because removing
            ' entries while enumerating the table would fail.
            Dim deadthreads As ArrayList = Nothing
            For Each thread As DictionaryEntry In Me.m_userThreads
                Dim t As Threading.Thread = CType(thread.Key, Threading.Thread)
                If t.IsAlive = False Then
                    If deadthreads Is Nothing Then deadthreads = New ArrayList
                    deadthreads.Add(t)
                End If
            Next

            If deadthreads Is Nothing = False Then
                For Each k As Threading.Thread In deadthreads
                    Me.m_userThreads.Remove(k)
                Next
                deadthreads.Clear()
            End If
            ' The flag is kept false when no mapping is left, so User skips the lookup entirely.
            Me.m_hasImpersonation = (Me.m_userThreads.Count > 0)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Maps the current thread to userID and creates that user's context only on first use; later
    ''' calls reuse it. Impersonating the logged-in user's own ID does nothing. A second call on the
    ''' same thread replaces the earlier mapping.
    ''' </summary>
    Public Sub SetImpersonation(ByVal userID As Long)
        If (m_User.IsAPIUser OrElse m_User.IsSolutionDeveloper) = False Then
            Throw New BW2SecurityException("ImpersonationPermission denied")
        End If
        SyncLock Me.Application
            SyncLock Me.m_userContexts
                If userID <> m_user.ID Then
                    Dim t As Threading.Thread = Threading.Thread.CurrentThread
                    If Me.m_userContexts.ContainsKey(userID) = False Then
                        Dim uc As New ImpersonationContext(Me, userID)
                        Me.m_userContexts(userID) = uc
                    End If
                    Me.m_userThreads(t) = userID
                    Me.m_hasImpersonation = True
                End If
            End SyncLock
        End SyncLock
    End Sub
    ''' <summary>
    ''' Returns 0 when the user has no permission or nothing is impersonated. Otherwise it returns
    ''' the current thread's ID, which is also 0 for a thread with no mapping. The Return inside
    ''' SyncLock still releases the lock.
    ''' </summary>
    Public Function GetImpersonationUserID() As Long
        If m_User.IsAPIUser OrElse m_User.IsSolutionDeveloper Then
            If Me.m_hasImpersonation = True Then
                SyncLock Me.m_userContexts
                    Dim t As Threading.Thread = Threading.Thread.CurrentThread
                    Return Me.m_userThreads(t)
                End SyncLock
            End If
        End If
        Return 0
    End Function

#End Region

    ''' <summary>
    ''' The image cache is cleared, not replaced, on reload, so this instance stays the same across
    ''' ReloadAllCachedData.
    ''' </summary>
    Public ReadOnly Property Images() As ImageCache
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return Me.m_ImageCache
        End Get
    End Property

    Public ReadOnly Property Translation() As TranslationCache
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return Me.m_TranslationCache
        End Get
    End Property

    ''' <summary>
    ''' Replaced by ReloadAllCachedData and OnLanguageChanged, so callers should read this property
    ''' again rather than keep the returned instance.
    ''' </summary>
    Public ReadOnly Property Cache() As Cache
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return Me.m_Cache
        End Get
    End Property

    Public ReadOnly Property TextElements() As TextElementCache
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return Me.m_TextElementCache
        End Get
    End Property

    ''' <summary>
    ''' Also rebuilt on both reload paths, together with GanttItemRules, TextElements and
    ''' ItemDefaultValues.
    ''' </summary>
    Public ReadOnly Property GridItemRules() As ItemRuleCache
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return Me.m_GridItemRuleCache
        End Get
    End Property

    Public ReadOnly Property GanttItemRules() As ItemRuleCache
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return Me.m_GanttItemRuleCache
        End Get
    End Property
    Public ReadOnly Property ItemDefaultValues() As DefaultValueCache
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return Me.m_DefaultValueCache
        End Get
    End Property
    Public ReadOnly Property TimeZoneConversion() As OblaTec.BW2Browser.TimeZoneConversion.TimeZoneConverter
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return m_TimezoneConversion
        End Get
    End Property

End Class
