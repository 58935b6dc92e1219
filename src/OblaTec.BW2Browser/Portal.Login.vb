' Handles logging a user into this portal and logging them out again. Both Login overloads and
' LoginWithPasskey lock on the Application, open the connection and send a LoginMessage, then hand
' over to SetLoginSettings. SetLoginSettings prepares the local folders, loads the on-disk caches
' and reads portal data, session, trusted assembly hashes and full-text settings in one DBScript.
' It then updates business objects and the cache, starts the background workers and checks the
' loaded assemblies. m_SendID is nonzero once logged in, and m_TrustedAssemblies (hash text to
' file name) is checked against m_App.m_AssembyHashCodes (assembly to hash). Logout and
' BeforeLogout clear the session and stop the worker threads.
Imports System.IO
Imports System.Drawing
Imports System.Threading
Imports OblaTec.BW2Global
Imports System.Windows.Forms
Imports System.Configuration

Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.SQL
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Messages
Imports OblaTec.BW2Browser.SystemSolution
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.TimeZoneConversion
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Transport

Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography

Imports Nortavex

''' <summary>
''' Represents a portal
''' </summary>
Partial Public Class Portal
    Implements IDisposable

#Region "Members"

    'assembly support

#End Region

    ''' <summary>
    ''' Moves per-portal data from the older layout under DataPath\Objects\&lt;guid&gt; and
    ''' DataPath\settings into the current one. The user's old settings folder becomes
    ''' UserPath\Settings, and the remaining old files and folders are deleted. It is called only
    ''' when SetLoginSettings has just created UserPath. On Error Resume Next lets each step run
    ''' even when an earlier path is missing or locked.
    ''' </summary>
    Private Sub CleanupOldFiles()
        On Error Resume Next
        System.IO.Directory.Delete((m_App.DataPath & "Objects\" & m_Guid & "\Cache"), True)
        System.IO.Directory.Delete((m_App.DataPath & "Objects\" & m_Guid & "\Patterns"), True)
        System.IO.Directory.Delete((m_App.DataPath & "Objects\" & m_Guid & "\Streams"), True)
        System.IO.File.Delete((m_App.DataPath & "Objects\" & m_Guid & "\ObjectGroups.BW2Info"))
        System.IO.File.Delete((m_App.DataPath & "Objects\" & m_Guid & "\Objects.BW2Info"))
        System.IO.File.Delete((m_App.DataPath & "Objects\" & m_Guid & "\Patterns.BW2Info"))
        System.IO.File.Delete((m_App.DataPath & "Objects\" & m_Guid & "\Solutions.BW2Info"))

        ' An existing Settings folder under UserPath is kept and the old copy is dropped;
        ' otherwise the old folder is moved into place.
        If Not System.IO.Directory.Exists(UserPath & "Settings") Then
            System.IO.Directory.Move((m_App.DataPath & "settings\" & m_Guid & "\" & RealUser.Name), (UserPath & "Settings"))
        Else
            System.IO.Directory.Delete((m_App.DataPath & "settings\" & m_Guid & "\" & RealUser.Name), True)
        End If
        ' Without the recursive flag these deletes succeed only on empty folders, so folders still
        ' holding other users' settings stay, and the error is skipped.
        System.IO.Directory.Delete((m_App.DataPath & "settings\" & m_Guid))
        System.IO.Directory.Delete((m_App.DataPath & "settings"))
        System.IO.Directory.Delete((m_App.DataPath & "Files"), True)
    End Sub

#Region "Assembly verification"
    ''' <summary>
    ''' Records a file's hash in two maps that CheckLoadedAssemblies compares: hash text to bare
    ''' file name in m_TrustedAssemblies, and assembly to raw hash bytes in
    ''' m_App.m_AssembyHashCodes.
    ''' </summary>
    Private Sub TrustAssembly(ByVal filename As String, ByVal ass As System.Reflection.Assembly)
        Dim hash() As Byte = Global.OblaTec.BW2Browser.BusinessObjects.FileManager.GetFileHash(filename)
        ' The file name is stripped of its directory so it matches Path.GetFileName in
        ' CheckLoadedAssemblies, e.g. "dir\sub\Foo.dll" becomes "Foo.dll".
        Dim index As Integer = filename.LastIndexOfAny("/\".ToCharArray)
        If index >= 0 Then
            filename = filename.Substring(index + 1)
        End If
        ' Item assignment overwrites, so two files with identical content keep only the last name
        ' registered.
        Me.m_TrustedAssemblies.Item(TextConverter.ByteArrayToText(hash)) = filename
        Me.m_App.m_AssembyHashCodes.Item(ass) = hash
    End Sub

    ''' <summary>
    ''' Marks the assembly in a separate map keyed by the Assembly itself; no hash is computed here.
    ''' </summary>
    Friend Sub DynamicTrustAssembly(ByVal ass As System.Reflection.Assembly)
        Me.m_DynamicTrustedAssemblies.Item(ass) = True
    End Sub

    ''' <summary>
    ''' Replace the security group for a BO
    ''' </summary>
    ''' <param name="SecGroupGuid"></param>
    ''' <remarks></remarks>
    Public Sub OverrideSecurityGroup(ByVal SecGroupGuid As String, ByVal ParamArray BOGuids() As String)
        ' Guids unknown to BusinessObjectInfos are skipped silently, and a repeated guid takes the
        ' most recent group.
        For Each str As String In BOGuids
            If Me.ConfigurationInfo.BusinessObjectInfos.Exists(str) Then
                Me.m_OverrideSecGroups.Item(str) = SecGroupGuid
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Initializes the hot key, override and group member caches from this portal; SetLoginSettings
    ''' calls it only after the text element, rule and default value caches have loaded.
    ''' </summary>
    Private Sub LoadCacheBasedData()
        Me.m_HotKeyCache.Init(Me)
        Me.m_OverrideCache.Init(Me)
        Me.m_BusinessObjectGroupMemberCache.Init(Me)
    End Sub

    Public ReadOnly Property HotKeyCache() As HotKeyCache
        Get
            Return Me.m_HotKeyCache
        End Get
    End Property

    Public ReadOnly Property OverrideCache() As Global.OblaTec.BW2Browser.SystemSolution.OverrideCache
        Get
            Return m_OverrideCache
        End Get
    End Property

    Friend ReadOnly Property BusinessObjectGroupMemberCache() As Global.OblaTec.BW2Browser.Infos.BusinessObjectGroupMemberCache
        Get
            Return m_BusinessObjectGroupMemberCache
        End Get
    End Property

    ''' <summary>
    ''' Copies every row of the item lock table into m_lockedItems, with the item ID as key and the
    ''' business object ID as value. Existing keys are overwritten but not removed. Any error is
    ''' traced and swallowed so that login carries on.
    ''' </summary>
    Private Sub UpdateLockedItems()
        Try
            Dim t As Table = GetTable("SELECT ItemLock_Item_ID, ItemLock_Item_BOID FROM tbw2ItemsLocks")
            Dim i As Integer
            For i = 0 To t.RowCount - 1
                Me.m_lockedItems.Item(CType(t.GetValue(i, 0), Long)) = CType(t.GetValue(i, 1), Long)
            Next
        Catch ex As Exception
            Me.Trace.BW2Trace(ex, Me)
        End Try
    End Sub

#Region "Login"

    ''' <summary>
    ''' Logs the user in or retrieves the sessionkey
    ''' </summary>
    ''' <returns>error message, empty string if successfull</returns>
    Friend Function Login(ByVal username As String, ByVal password As String) As String
        ' Password login without a certificate subject.
        Return Login(username, password, Nothing)
    End Function

    ''' <summary>
    ''' Same flow as Login but authenticates with a credential fetched from the injected Hello auth
    ''' service instead of a password. Returns "" on success or when already logged in, otherwise an
    ''' error text.
    ''' </summary>
    Friend Function LoginWithPasskey(ByVal username As String) As String
        ' Locking on the shared Application lets only one login run at a time across everything
        ' using that object.
        SyncLock Me.Application
            ' m_loggingIn is reset to False only near the end of a successful SetLoginSettings.
            m_loggingIn = True

            ' m_SendID is set to 1 during cache loading and reset to 0 by Logout, so a second call
            ' returns success without another request.
            If Me.m_SendID > 0 Then
                'already logged in
                Return ""
            End If

            Dim lm As LoginMessage

            ' Connection failures are logged with the connect string and rethrown, unlike request
            ' failures, which are returned as text.
            Try
                InitConnection(m_ConnectString)
            Catch ex As Exception
                m_Trace.Log("Connecting to " & m_ConnectString, Me)
                m_Trace.Log(ex, Me)
                Throw
            End Try

            'show status progress
            Dim lastVis As Boolean = Me.m_App.StatusProgressVisible
            ' The previous visibility is restored on every return path below, including inside
            ' SetLoginSettings.
            Me.m_App.StatusProgressVisible = True

            'set style to previous value
            Me.Application.m_CurrentStyle.Colors.BaseColor = Me.m_BaseColor

            ' The async call is waited on synchronously inside the lock; GetAwaiter().GetResult()
            ' rethrows the original exception rather than an AggregateException.
            Dim helloCredential = ContainerFactory.GetItem(Of IWindowsHelloAuthService)(Nothing).GetWindowsHelloCredential(username).GetAwaiter().GetResult()
            lm = New LoginMessage(Me, username, helloCredential)
            Try
                ' A failed request restores the progress bar, closes the trace and returns the
                ' exception message as the error string.
                lm.Request()
            Catch ex As Exception
                Me.m_App.StatusProgressVisible = lastVis
                m_Trace.BW2Trace(ex, Me)
                m_Trace.Close()
                Return ex.Message
            End Try
            Return SetLoginSettings(lm, lastVis)
        End SyncLock
    End Function

    ''' <summary>
    ''' Logs the user in or retrieves the sessionkey
    ''' </summary>
    ''' <returns>error message, empty string if successfull</returns>
    Friend Function Login(ByVal username As String, ByVal password As String, ByVal certificateSubject As String) As String
        ' Identical to LoginWithPasskey except that the LoginMessage carries the password and
        ' optional certificate subject.
        SyncLock Me.Application
            m_loggingIn = True

            If Me.m_SendID > 0 Then
                'already logged in
                Return ""
            End If

            Dim lm As LoginMessage

            Try
                InitConnection(m_ConnectString)
            Catch ex As Exception
                m_Trace.Log("Connecting to " & m_ConnectString, Me)
                m_Trace.Log(ex, Me)
                Throw
            End Try

            'show status progress
            Dim lastVis As Boolean = Me.m_App.StatusProgressVisible
            Me.m_App.StatusProgressVisible = True

            'set style to previous value
            Me.Application.m_CurrentStyle.Colors.BaseColor = Me.m_BaseColor

            ' A Nothing certificateSubject comes from the two-argument overload.
            lm = New LoginMessage(Me, username, password, certificateSubject)
            Try
                lm.Request()
            Catch ex As Exception
                Me.m_App.StatusProgressVisible = lastVis
                m_Trace.BW2Trace(ex, Me)
                m_Trace.Close()
                Return ex.Message
            End Try
            Return SetLoginSettings(lm, lastVis)
        End SyncLock
    End Function

    ''' <summary>
    ''' Completes a login after a successful request and returns "" on success. Early failures while
    ''' reading portal data return an error text, but later failures are traced and rethrown. Steps
    ''' run in order: language and time zone setup, local cache load, one DB round trip, server
    ''' cache update, then workers and assembly checks.
    ''' </summary>
    Friend Function SetLoginSettings(ByVal lm As LoginMessage, ByVal lastVis As Boolean) As String
        Try
            Try
                Dim preferredLanguages As String = String.Empty
                ' The default preference lists every caption index, e.g. CaptionCount 3 gives
                ' "1;2;3"; a count of zero gives "".
                For langIndex As Integer = 1 To Me.m_TranslationCache.CaptionCount
                    If langIndex > 1 Then preferredLanguages &= ";"
                    preferredLanguages &= langIndex
                Next
                Me.User.SetPreferredLanguages(preferredLanguages)
            Catch
            End Try

            Try
                ' A nonempty language list from the server replaces that default; failures in
                ' either block are ignored.
                Dim preferredLanguages As String = lm.UserLanguage
                If Not String.IsNullOrEmpty(preferredLanguages) Then
                    Me.User.SetPreferredLanguages(preferredLanguages)
                End If
            Catch
            End Try

            'TimeZone
            Me.m_TimezoneConversion = New BW2Browser.TimeZoneConversion.TimeZoneConverter
            Me.m_TimezoneConversion.Initialize(Me)

            m_App.StatusProgressText = "Loading Cache..."

            Dim i As Integer
            ' At most two attempts. A BW2Exception wipes Cache, Patterns and Streams under
            ' UserPath and retries once; if the second attempt fails too, the loop ends without
            ' rethrowing.
            For i = 0 To 1
                Try
                    'load TextElements from file to memory
                    If Not System.IO.Directory.Exists(m_App.DataPath & "Objects\") Then
                        System.IO.Directory.CreateDirectory(m_App.DataPath & "Objects\")
                    End If
                    If Not System.IO.Directory.Exists(m_App.DataPath & "Objects\" & m_Guid) Then
                        System.IO.Directory.CreateDirectory(m_App.DataPath & "Objects\" & m_Guid)
                    End If
                    If Not System.IO.Directory.Exists(PortalPath & "Assemblies") Then
                        System.IO.Directory.CreateDirectory(PortalPath & "Assemblies")
                    End If
                    If Not System.IO.Directory.Exists(PortalPath & "Users") Then
                        System.IO.Directory.CreateDirectory(PortalPath & "Users")
                    End If
                    ' CleanupOldFiles runs only when the user folder is new, so old data is
                    ' migrated once per user.
                    If Not System.IO.Directory.Exists(UserPath) Then
                        System.IO.Directory.CreateDirectory(UserPath)
                        CleanupOldFiles()
                    End If
                    If Not System.IO.Directory.Exists(TempPath) Then
                        System.IO.Directory.CreateDirectory(TempPath)
                    End If
                    If Not System.IO.Directory.Exists(UserPath & "Patterns") Then
                        System.IO.Directory.CreateDirectory((UserPath & "Patterns"))
                    End If
                    If Not System.IO.Directory.Exists(UserPath & "Cache") Then
                        System.IO.Directory.CreateDirectory((UserPath & "Cache"))
                    End If
                    If Not System.IO.Directory.Exists(UserPath & "Streams") Then
                        System.IO.Directory.CreateDirectory((UserPath & "Streams"))
                    End If

                    m_App.StatusProgressPercent = 0.0

                    ' Eight increments of 12.5 take the bar from 0 to 100.
                    Dim percent As Double = 12.5
                    Dim Pos As Double = 0
                    m_App.StatusProgressPercent = Pos
                    ' Set when any of the four info loads reports False, which later forces a full
                    ' cache reload through MaxVersion -1.
                    Dim infovorschub As Boolean = False
                    If Not m_Patterns.Load() Then
                        infovorschub = True
                    End If
                    Pos += percent
                    m_App.StatusProgressPercent = Pos
                    If Not m_ConfigurationInfo.BusinessObjectGroupInfos.Load() Then
                        infovorschub = True
                    End If
                    Pos += percent
                    m_App.StatusProgressPercent = Pos
                    If Not m_ConfigurationInfo.BusinessObjectInfos.Load() Then
                        infovorschub = True
                    End If
                    Pos += percent
                    m_App.StatusProgressPercent = Pos
                    If Not m_ConfigurationInfo.BusinessSolutionInfos.Load() Then
                        infovorschub = True
                    End If
                    Pos += percent
                    m_App.StatusProgressPercent = Pos

                    ' Storage group, translation and image loads do not affect infovorschub.
                    m_ConfigurationInfo.StorageGroupInfos.Load()
                    Pos += percent
                    m_App.StatusProgressPercent = Pos
                    m_TranslationCache.Load()
                    Pos += percent
                    m_App.StatusProgressPercent = Pos
                    m_ImageCache.Load()

                    ' From here on the portal counts as logged in, so the Login methods return
                    ' early.
                    m_SendID = 1

                    Try
                        ' An unreadable cache file is handled here rather than by the retry loop:
                        ' the cache folders are wiped and MaxVersion is set to -1 so the server
                        ' update reloads everything.
                        m_Cache.LoadFile()
                    Catch ex As Exception
                        m_Trace.Log(ex, m_Cache)
                        m_App.StatusProgressText = "Reloading Cache..."
                        Try
                            System.IO.Directory.Delete((UserPath & "\Cache"), True)
                            System.IO.Directory.Delete((UserPath & "\Patterns"), True)
                            System.IO.Directory.Delete((UserPath & "\Streams"), True)
                        Catch exc As Exception
                            m_Trace.BW2Trace(exc, Me)
                        End Try
                        m_Cache.MaxVersion = -1
                    End Try

                    If infovorschub Then
                        m_Cache.MaxVersion = -1
                    End If

                    m_TextElementCache.Load()
                    m_GridItemRuleCache.Load()
                    m_GanttItemRuleCache.Load()
                    m_DefaultValueCache.Load()

                    Pos += percent
                    m_App.StatusProgressPercent = Pos
                    ' The group member, hot key and override caches need the caches loaded just
                    ' above.
                    LoadCacheBasedData()

                    Pos += percent
                    m_App.StatusProgressPercent = Pos

                    m_App.StatusProgressText = ""
                    m_App.StatusProgressPercent = 0.0

                    ' Success skips the second attempt.
                    Exit For
                Catch BW2Ex As BW2Exception
                    m_App.StatusProgressText = "Reloading Cache..."
                    Try
                        System.IO.Directory.Delete((UserPath & "\Cache"), True)
                        System.IO.Directory.Delete((UserPath & "\Patterns"), True)
                        System.IO.Directory.Delete((UserPath & "\Streams"), True)
                    Catch exc As Exception
                        m_Trace.BW2Trace(exc, Me)
                    End Try
                End Try
            Next

            Me.m_App.StatusProgressVisible = lastVis

            Dim portalinfo As Table
            Try

                ' Configuration is filled from the loaded infos before the script reads portal
                ' data.
                m_ConfigurationInfo.Fill()

                Using Script As New DBScript(Me)
                    With Script
                        ' The timeout is raised by 10000 over the script's default, and automatic
                        ' cache updates are turned off while this script runs.
                        .Timeout += 10000
                        .AutomaticCacheUpdate = False
                        Script.AddSelect("portalinfo", "SELECT * FROM tbw2PortalInfo")
                        Script.AddSelect("session", ("SELECT Session_ID FROM tbw2Sessions WHERE Session_Guid='" & Me.m_SessionGuid & "'"))
                        Script.AddSelect("assemblies", "SELECT Stream_Stream0 FROM tbw2Streams WHERE Stream_BOID = " & "(SELECT Item_ID FROM tbw2Items WHERE Item_Guid='a7c63bd7-ce6a-40c9-825c-220ea34903b1')")
                        ' If this select fails, its value is missing and CBool at the trusted-user
                        ' assignment fails, which leaves the user untrusted.
                        Script.AddSelectIgnoreException("user", "SELECT User_AllowAutomation FROM tbw2Users WHERE User_ID=" & CStr(User.ID))
                        Script.AddSelect("seid", Me.DBHelper.SelectIdentCurrent("tpelriVexEvents"))
                        Script.AddSelect("FTDef", "SELECT BusinessObjectInfo_ID, BusinessObjectInfo_FulltextKeywordTables, " &
                                         "CASE WHEN BusinessObjectInfo_FulltextIndexSuppressed=1 THEN '1=1' " &
                                         "ELSE [BusinessObjectInfo_FulltextQueryTemplate] END " &
                                         "FROM tbw2BusinessObjectInfos")
                        ' All selects travel in one round trip and are read by name from the
                        ' ResultSet.
                        Dim rs As ResultSet = Script.Execute()
                        Me.LastServerEventID = CLng(rs.GetValue("seid"))
                        ' A current identity of 0 is stored as Long.MinValue.
                        If Me.LastServerEventID = 0 Then Me.LastServerEventID = Long.MinValue
                        Dim bofinfos As Table = rs.GetTable("FTDef")
                        For r As Integer = 0 To bofinfos.RowCount - 1
                            Dim ftk As String = CStr(bofinfos.GetValue(r, 1))
                            Dim ftq As String = CStr(bofinfos.GetValue(r, 2))
                            ' An empty template becomes "1=1", the same value the CASE yields when
                            ' full-text indexing is suppressed.
                            If String.IsNullOrEmpty(ftq) Then ftq = "1=1"
                            Dim boid As Long = CLng(bofinfos.GetValue(r, 0))
                            ' Rows for business objects not loaded locally are skipped.
                            If ConfigurationInfo.BusinessObjectInfos.Exists(boid) Then
                                Dim boi As BusinessObjectInfo = ConfigurationInfo.BusinessObjectInfos(boid)
                                boi.m_FulltextKeywordTables = ftk
                                boi.m_FulltextQueryTemplate = ftq
                            End If
                        Next

                        portalinfo = rs.GetTable("portalinfo")
                        ' If the session row is missing, this throws and the outer handler returns
                        ' "Error in Login: ...".
                        Me.m_SessionID = CLng(rs.GetTable("session").GetValue(0, 0))
                        Dim assemblies As Table = rs.GetTable("assemblies")
                        ' The stream column is expanded into a table whose columns are tested by
                        ' name, so an absent hash column skips the whole loop.
                        assemblies = assemblies.ExtractStreamColumns()
                        Try
                            If assemblies.Columns("CurrentSolutionHashCode") Then
                                For i = 0 To assemblies.RowCount - 1
                                    If assemblies.GetValue(i, "CurrentSolutionHashCode") IsNot Nothing Then
                                        Try
                                            Dim name As String = CStr(assemblies.GetValue(i, "Server_Filename"))
                                            ' The name is stripped the same way as in
                                            ' TrustAssembly so that both sources store bare file
                                            ' names.
                                            Dim nameindex As Integer = name.LastIndexOfAny("/\".ToCharArray)
                                            If nameindex >= 0 Then
                                                name = name.Substring(nameindex + 1)
                                            End If
                                            Me.m_TrustedAssemblies.Item(TextConverter.ByteArrayToText(CType(assemblies.GetValue(i, "CurrentSolutionHashCode"), Byte()))) = name
                                        Catch ex As Exception
                                            ' A bad row is logged and skipped; the other rows are
                                            ' still trusted.
                                            m_Trace.Log(ex, Me)
                                        End Try
                                    End If
                                Next
                            End If
                            ' Any failure in this block, including the hash loop's column test,
                            ' leaves the user untrusted, which makes CheckLoadedAssemblies enforce
                            ' its checks.
                            Me.m_User.m_TrustedUser = CBool(rs.GetValue("user"))
                        Catch
                            Me.m_User.m_TrustedUser = False
                        End Try
                    End With
                End Using

                ' A start business object is required; an empty value throws and the login fails
                ' with the message below.
                Me.m_StartBusinessObjectGUID = CStr(portalinfo.GetValue(0, "PortalInfo_StartBusinessObject_Guid"))
                If Me.m_StartBusinessObjectGUID = "" Then
                    Throw New InvalidOperationException("Portal startup object is not defined. Check PortalInfo_StartBusinessObject_Guid in tbw2PortalInfo")
                End If

                ' These columns are optional; a missing column leaves the previous value in place.
                Try
                    Me.m_IncomingCallBusinessObjectGUID = CStr(portalinfo.GetValue(0, "PortalInfo_IncomingCallBusinessObject_Guid"))
                Catch
                End Try

                Try
                    Me.m_OutgoingCallBusinessObjectGUID = CStr(portalinfo.GetValue(0, "PortalInfo_OutgoingCallBusinessObject_Guid"))
                Catch
                End Try

                Try
                    Me.m_EmailBusinessObjectGUID = CStr(portalinfo.GetValue(0, "PortalInfo_EmailBusinessObject_Guid"))
                Catch
                End Try

                Try
                    m_Name = CStr(portalinfo.GetValue(0, "PortalInfo_Name"))
                Catch
                End Try
            Catch ex As Exception
                Me.m_Trace.BW2Trace(ex, Me)
                m_Trace.Close()
                Return "Error in Login: " & ex.Message
            End Try

            ' With MaxVersion -1 everything is reloaded from the server, so existing infos are
            ' validated only when the local cache is kept.
            If Me.Cache.MaxVersion <> -1 Then
                With Me.m_ConfigurationInfo.BusinessObjectInfos
                    For boIndex As Integer = 0 To .Count - 1
                        .GetItem(boIndex).Validate(True)
                    Next
                End With
            End If

            Me.m_TranslationCache.SetTempCurrentCaptions()

            If Me.Application.ProgressBarProvider IsNot Nothing Then
                Me.Application.ProgressBarProvider.ProgressBarVisible = True
            End If
            ' Captured once so that UpdateBO and UpdateCache both start from the version that
            ' existed before either ran.
            Dim oldCacheVersion = Me.Cache.MaxVersion

            ' See OptimizedDownloaderDisabledByConfiguration: optimization is off unless the
            ' config setting turns it on and no command-line switch turns it off.
            If OptimizedDownloaderDisabledByConfiguration() Then
                tsCacheUpdate.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, "Optimized cache update is disabled by configuration parameters")
                tsCacheUpdate.TraceEvent(System.Diagnostics.TraceEventType.Verbose, 0, "Starting legacy cache update...")
            Else
                tsCacheUpdate.TraceEvent(System.Diagnostics.TraceEventType.Verbose, 0, "Starting optimized cache update...")
            End If
            Dim sw = System.Diagnostics.Stopwatch.StartNew
            ' The optimized flag passed to UpdateBO is the negation of the disabled check.
            Me.UpdateBO(Me.Application.ProgressBarProvider, oldCacheVersion, Not OptimizedDownloaderDisabledByConfiguration)
            Me.UpdateCache(Me.Application.ProgressBarProvider, oldCacheVersion)
            sw.Stop()
            tsCacheUpdate.TraceEvent(System.Diagnostics.TraceEventType.Information, 0, "Completed cache update in {0} ms", sw.ElapsedMilliseconds)

            Me.Application.FileManager.InitBlockedTypes(Long.MinValue)

            'skin.initcomplete now that all parameters are loaded
            Skin.BW2Skin.Instance.InitComplete()

            ' Workers start only after caches and configuration are current.
            m_fileServer = New FileServer(Me)
            m_AsyncGetTableProvider = New AsyncGetTableProvider(Me)
            m_AsyncGetTableProvider.Start()

            'Update the current user
            Me.UpdateUser()
            ' A failed assembly check logs non-administrators out and rethrows; portal
            ' administrators only get a trace and stay logged in.
            Try
                Me.CheckLoadedAssemblies()
            Catch ex As Global.OblaTec.BW2Global.BW2SecurityException
                If Me.User.IsPortalAdministrator Then
                    Me.Trace.BW2Trace(ex, Me)
                Else
                    Me.Logout()
                    Throw
                End If
            End Try
            ' Cleared only once the assembly check has passed.
            m_loggingIn = False

            'Start polling for server push events 
            If Me.ServerPushEnabled Then
                m_serverpushThread = New Thread(New ThreadStart(AddressOf Me.ServerPushClientLoop))
                m_serverpushThread.Start()
            End If

            m_LocalEventsThread = New Thread(New ThreadStart(AddressOf Me.LocalEventsThreadMethod))
            m_LocalEventsThread.Start()

            Me.UpdateLockedItems()

        Catch ex As Exception
            If Me.Application Is Nothing Then
                m_Trace.Log("Application=nothing", Me)
            ElseIf Me.Application.FileManager Is Nothing Then
                m_Trace.Log("Application.FileManager=nothing", Me)
            End If
            Me.m_Trace.BW2Trace(ex, Me)
            Throw
        End Try

        ' The cache file is saved only after a successful login.
        Me.m_Cache.SaveFile()

        Dim regstream As String
        ' A nonempty entry is parsed as a boolean, defaulting to False if it cannot be parsed; an
        ' empty entry leaves LogGetTables unchanged.
        regstream = RegistryEntry("f70f1086-ee32-4fc9-92e2-83f2d4097ffd")
        If regstream <> "" Then LogGetTables = TextConverter.ToBoolean(regstream, False)

        ' The integration is configured only when its registry flag is on and the application is
        ' interactive.
        If RegistryEntryBoolean("4bc27ab4-acf3-4120-a8ac-e63f367dcb0d") AndAlso Me.Application.Interactive Then
            'CPortal Integration activated
            Dim settings As CPortalConnectionSettings = ContainerFactory.GetItem(Of CPortalConnectionSettings)(Nothing)
            ' The app setting takes precedence; otherwise the base is derived from a tunnel URL
            ' ending in "/prime/", e.g. ".../base/prime/" minus 6 characters gives ".../base/".
            Dim portalUrl As String = ConfigurationManager.AppSettings.Get("CPortalBaseUrl")
            If String.IsNullOrEmpty(portalUrl) AndAlso Me.TunnelURL.EndsWith("/prime/") Then
                portalUrl = Me.TunnelURL.Substring(0, Me.TunnelURL.Length - ("prime/".Length))
            End If
            settings.BaseUrl = portalUrl
            ' The token and its expiry from the login reply are applied only when a base URL was
            ' found.
            If Not String.IsNullOrEmpty(settings.BaseUrl) Then
                settings.Token = lm.CPortalToken
                settings.TokenExpiration = lm.CPortalTokenExpiration
                m_Trace.Log("CPortal integration activated with base url " & portalUrl, Me)
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns at once for trusted users and solution developers. Otherwise it checks every entry
    ''' in m_App.m_AssembyHashCodes and throws on the first one that fails. An entry fails when its
    ''' hash is not in m_TrustedAssemblies, or when the name stored for that hash differs from the
    ''' file name, ignoring case.
    ''' </summary>
    Private Sub CheckLoadedAssemblies()
        'nur wenn kein trusted user
        If User.m_TrustedUser OrElse User.IsSolutionDeveloper Then Return

        Dim de As IDictionaryEnumerator = Me.m_App.m_AssembyHashCodes.GetEnumerator
        While de.MoveNext()
            Dim kv As DictionaryEntry = CType(de.Current, DictionaryEntry)
            ' Only the file name of the assembly's location is compared, so the same file in
            ' another folder passes.
            Dim asname As String = System.IO.Path.GetFileName(DirectCast(kv.Key, System.Reflection.Assembly).Location)
            Dim hash As String = TextConverter.ByteArrayToText(CType(kv.Value, Byte()))
            If Not m_TrustedAssemblies.ContainsKey(hash) Then
                Throw New BW2SecurityException(String.Format("Verification failed for assembly {0}. Hash code does not match any portal assembly", asname))
            End If
            If Not String.Equals(CStr(m_TrustedAssemblies(hash)), asname, StringComparison.InvariantCultureIgnoreCase) Then
                Throw New BW2SecurityException(String.Format("Verification failed for assembly {0}. Hash code does not match hash code of the portal assembly", asname))
            End If
        End While
    End Sub

    ''' <summary>
    ''' Returns True if any command-line argument equals "nodownloadoptimization", ignoring case.
    ''' Otherwise it returns False only when CacheDownloadOptimization is "true", ignoring case, so
    ''' a missing setting disables optimization.
    ''' </summary>
    Private Function OptimizedDownloaderDisabledByConfiguration() As Boolean
        For Each par As String In System.Environment.GetCommandLineArgs
            If String.Compare(par, "nodownloadoptimization", True) = 0 Then
                Return True
            End If
        Next
        If String.Compare(ConfigurationManager.AppSettings.Get("CacheDownloadOptimization"), "true", True) = 0 Then
            Return False
        End If
        Return True
    End Function


    Public Sub SetDefaultOnlineStatus()
    End Sub

#End Region

#Region "Logout"

    ''' <summary>
    ''' Is invoked before the level one application memory is lost
    ''' </summary>
    Friend Sub BeforeLogout()
        'this method ensures that we call abort only if the thread is still alive
        'if not we can not catch th exception and it will be logged in the eventlog
        If Me.m_LocalEventsThread IsNot Nothing Then
            ' The field is cleared before waiting, so other code sees no thread while it stops.
            ' The thread gets up to 2000 ms to finish before Abort, and Abort errors are
            ' swallowed.
            Dim safelyStopped = Me.m_LocalEventsThread
            Me.m_LocalEventsThread = Nothing
            safelyStopped.Join(2000)
            Try
                If safelyStopped.IsAlive Then
                    safelyStopped.Abort()
                End If
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Logs the user out
    ''' </summary>
    Friend Sub Logout()
        ' Clearing m_SendID lets a later Login proceed instead of returning early.
        Me.m_SessionGuid = ""
        Me.m_SendID = 0
        Me.m_Key = Nothing

        ' Stops the push thread like BeforeLogout stops the local events thread: clear the field,
        ' wait 2000 ms, then abort if still running.
        If Me.ServerPushEnabled AndAlso Me.m_serverpushThread IsNot Nothing Then
            'this method ensures that we call abort only if the thread is still alive
            'if not we can not catch the exception and it will be logged in the eventlog
            Dim safelyStopped = Me.m_serverpushThread
            Me.m_serverpushThread = Nothing
            safelyStopped.Join(2000)
            Try
                If safelyStopped.IsAlive Then
                    safelyStopped.Abort()
                End If
            Catch
            End Try
        End If
        ' Expects the provider that SetLoginSettings created during login.
        Me.m_AsyncGetTableProvider.Stop()
    End Sub

#End Region

End Class
