' Runs one portal's server-side lifecycle against its database. At startup it deploys updated
' server files from stored streams through an external replacer, registers this machine in a
' shared server table and writes an encrypted state record. After that, two timers take over. The
' stat timer fires about once a minute: it refreshes performance data, elects a master, writes
' traffic and session statistics, and ends sessions with no recent live tick. The daily timer
' prunes cache updates and logs, writes state again and archives old statistics. StopPortal and
' Dispose tear the timers down under the same lock their handlers check.
Imports System.IO
Imports System.Threading
Imports System.Timers
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Security

''' <summary>
''' One instance per portal GUID; it owns its two timers, its server-events object and a table of
''' this portal's sessions, and Dispose releases all of them.
''' </summary>
Friend Class Portal
    Implements System.IDisposable

    ''' <summary>
    ''' Counter IDs written to the statistics table's counter-type column; the archiving step keeps
    ''' the daily maximum for UserSessions (1) and the daily sum for every other type.
    ''' </summary>
    Friend Enum CounterType As Short
        ServerEvents_Sent = 5
        ServerEvents_Generated = 4
        UserSessions = 1
        Traffic_In = 2
        Traffic_Out = 3

        Custom_Base = 1000
    End Enum

    ''' <summary>
    ''' Row limit for each DELETE TOP batch; PerformCleanupInBatches keeps looping while a batch
    ''' removes exactly this many rows.
    ''' </summary>
    Private Const CleanupBacthSize As Integer = 1000

    Public Event InternalServerEvent(ByVal se As ServerEvent)
    ''' <summary>
    ''' Set while a stat tick runs, so an overlapping Elapsed call returns at once instead of doing
    ''' the minute's work twice.
    ''' </summary>
    Private m_StatTimer_Processing As Boolean = False
    ''' <summary>
    ''' Calls to RegisterPerformanceCounters since the last failed creation; creation is only
    ''' attempted when this is a multiple of 10.
    ''' </summary>
    Private m_regPC_count As Integer = 0
    ''' <summary>
    ''' Name of the server currently marked master, refreshed by UpdateServerInfo and used to tag
    ''' the server list.
    ''' </summary>
    Private m_Master_ServerName As String = ""
    Private m_isMaster As Boolean

    Private pc_cpu As PerformanceCounter
    Private pc_mem As PerformanceCounter
    Private pc_mem_pg As PerformanceCounter
    Private pc_disk As PerformanceCounter
    Private pc_cpu_wp As PerformanceCounter
    Private m_dailyProcessing As Boolean = False
    Private m_pc_cpu_v As Single

    Private m_Guid As String
    Private m_App As Application
    Private m_StorageGroupInfo As Transactions.StorageGroupInfo
    Private m_ServerEvents As ServerEvents
    Private m_Version As String = ""
    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach the Elapsed handlers whenever these fields
    ''' are assigned.
    ''' </summary>
    Private WithEvents m_StatTimer As System.Timers.Timer
    Private WithEvents m_DailyTimer As System.Timers.Timer

    ''' <summary>
    ''' Database row ID of this portal, read from the portal info table at the start of
    ''' UploadBrowserFiles; it stays 0 if that table has no row.
    ''' </summary>
    Friend ID As Long

    ''' <summary>
    ''' Starts the portal at once unless the application reports its state as "Stopped"; otherwise
    ''' StartPortal must be called later.
    ''' </summary>
    Friend Sub New(ByVal portalGuid As String, ByVal app As Application, ByVal sgi As Transactions.StorageGroupInfo)
        m_Guid = portalGuid
        m_App = app
        m_StorageGroupInfo = sgi
        If app.PortalState(portalGuid) <> "Stopped" Then
            StartPortal()
        End If
    End Sub

    Friend Sub StartPortal()
        ' The invariant culture makes numbers and dates concatenated into SQL on this thread use a
        ' '.' decimal separator and invariant formats.
        Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture
        If m_isrunning = False Then
            BW2Global.Application.log("Starting up portal " & Guid)
            Dim t As Long
            Dim n, d As Date
            Dim h As Double
            Dim rnd As Random
            ' Each startup step has its own Try, so a failed upload, registration or state write
            ' still leaves the timers running.
            Try
                UploadBrowserFiles()
            Catch ex As Exception
                BW2Global.Application.log(ex.Message)
                BW2Global.Application.log(ex.StackTrace)
            End Try
            Try
                RegisterServerInfo()
            Catch ex As Exception
            End Try
            Try
                WriteServerState()
            Catch
            End Try
            m_StatTimer = New System.Timers.Timer
            m_DailyTimer = New System.Timers.Timer
            t = Now.Ticks
            ' Ticks are 100 ns, so 600000000 is one minute and the first stat tick lands 5 s after
            ' the next minute boundary. At 12:00:30.000 the remainder is 300000000, giving
            ' 350000000 ticks, or 35000 ms, so it fires at 12:01:05; intervals range from 5 s to
            ' just under 65 s.
            t = 650000000L - t Mod 600000000L
            m_StatTimer.Interval = CInt(t / 10000)
            m_StatTimer.Enabled = True
            m_StatTimer.AutoReset = True
            m_isrunning = True
            n = Date.Now
            d = Date.Today
            h = n.TimeOfDay.TotalHours
            ' The first daily run targets today 04:00 if it is before 4 am, today 23:00 if before
            ' 11 pm, and otherwise 04:00 tomorrow (today plus 28 h). At 10:15 the target is 23:00.
            If h < 4 Then
                d = d.AddHours(4)
            ElseIf h < 23 Then
                d = d.AddHours(23)
            Else
                d = d.AddHours(28)
            End If
            ' Adds 0 to 1799 random seconds, seeded from the current millisecond, so the daily run
            ' does not start exactly on the hour.
            rnd = New Random(n.Millisecond)
            d = d.AddSeconds(rnd.Next(0, 1800))
            ' Interval in ms from now to the target: with a 23:10 target at 10:15 that is 12 h 55
            ' min, or 46500000 ms.
            t = d.Ticks - n.Ticks
            m_DailyTimer.Interval = CInt(t / 10000)
            ' One-shot: m_DailyTimer_Elapsed switches it to a one-day interval and starts it
            ' again.
            m_DailyTimer.AutoReset = False
            m_DailyTimer.Start()
            ' Created last, after the timers exist; StopPortal and Dispose release it.
            m_ServerEvents = New ServerEvents(Me)
        End If
    End Sub

    ''' <summary>
    ''' Errors are ignored so every teardown step runs. Clearing m_isrunning under the lock on Me
    ''' makes both Elapsed handlers, which check it under the same lock, exit early from then on.
    ''' </summary>
    Friend Sub StopPortal()
        On Error Resume Next
        If m_isrunning = True Then
            SyncLock Me
                m_isrunning = False
                If m_StatTimer IsNot Nothing Then
                    m_StatTimer.Enabled = False
                End If
                If m_DailyTimer IsNot Nothing Then
                    m_DailyTimer.Stop()
                End If
                If m_StatTimer IsNot Nothing Then
                    m_StatTimer.Dispose()
                End If
                If m_DailyTimer IsNot Nothing Then
                    m_DailyTimer.Dispose()
                End If
                m_StatTimer = Nothing
                m_DailyTimer = Nothing
            End SyncLock
            If m_ServerEvents IsNot Nothing Then
                m_ServerEvents.Dispose()
            End If
            m_ServerEvents = Nothing
            ' Releases the performance counters created at registration.
            UnregisterServerInfo()
        End If
    End Sub

    Friend Sub RaiseInternalServerEvent(ByVal se As ServerEvent)
        RaiseEvent InternalServerEvent(se)
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when there is no row; a database NULL
    ''' comes back as DBNull.Value. Only the reader is closed, so this overload works inside the
    ''' caller's transaction, as WriteMutation uses it.
    ''' </summary>
    Friend Function DbReadScalar(ByVal selectSQL As String, ByVal sg As Transactions.StorageGroup) As Object
        Try
            Dim dbr As IDataReader = sg.GetDataReader(selectSQL)
            If dbr.Read Then
                Return dbr.GetValue(0)
            End If
        Finally
            sg.CloseDataReader()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same as the overload above, but on a fresh non-transactional storage group that is closed
    ''' afterwards.
    ''' </summary>
    Friend Function DbReadScalar(ByVal selectSQL As String) As Object
        Dim sg As Transactions.StorageGroup = m_StorageGroupInfo.Create(False)
        Try
            Dim dbr As IDataReader = sg.GetDataReader(selectSQL)
            If dbr.Read Then
                Return dbr.GetValue(0)
            End If
        Finally
            sg.CloseDataReader()
            sg.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns every column of the first row as an array sized to the field count, or Nothing when
    ''' the query yields no row.
    ''' </summary>
    Friend Function DbReadScalars(ByVal selectSQL As String) As Object()
        Dim sg As Transactions.StorageGroup = m_StorageGroupInfo.Create(False)
        Try
            Dim dbr As IDataReader = sg.GetDataReader(selectSQL)
            If dbr.Read Then
                Dim values(dbr.FieldCount - 1) As Object
                dbr.GetValues(values)
                Return values
            End If
        Finally
            sg.CloseDataReader()
            sg.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Default property, used as portal(entryGuid, userId). A row for the given user always
    ''' overwrites the result, while the shared row with a NULL user only fills a result that is
    ''' still Nothing. With a default of "A" and a user value of "B", the result is "B". Returns
    ''' Nothing when neither row exists.
    ''' </summary>
    Public Default ReadOnly Property RegistryValue(ByVal entryGuid As String, ByVal UserID As Long) As String
        Get
            Dim sg As Transactions.StorageGroup = StorageGroupInfo.Create(True)
            Try
            Dim dbr As IDataReader = sg.GetDataReader("SELECT UserRegistryEntry_User_ID,UserRegistryEntry_Value FROM tbw2UserRegistryEntries WHERE UserRegistryEntry_RegistryEntry_ID=(SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & Replace(entryGuid, "'", "''") & "') AND (UserRegistryEntry_User_ID IS NULL OR UserRegistryEntry_User_ID = " & UserID & ")")
            Dim result As String = Nothing
            Do While dbr.Read
                Dim entryUser As Object = dbr.GetValue(0)
                Dim entryValue As Object = dbr.GetValue(1)
                ' A NULL value becomes Nothing, which CStr passes through unchanged.
                If entryValue Is DBNull.Value Then
                    entryValue = Nothing
                End If
                If entryUser Is DBNull.Value Then
                    If result Is Nothing Then
                        result = CStr(entryValue)
                    End If
                Else
                    result = CStr(entryValue)
                End If
            Loop
            Return result
            Finally
                sg.Close()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The caller owns the returned storage group and must close it.
    ''' </summary>
    Friend Function CreateStorageGroup(Optional ByVal AllowTransactions As Boolean = False) As Transactions.StorageGroup
        Return m_StorageGroupInfo.Create(AllowTransactions)
    End Function

    ''' <summary>
    ''' Looks up an item's numeric ID from its GUID, doubling single quotes for the SQL literal, and
    ''' throws when no item matches. Only the reader is closed, so the caller's storage group stays
    ''' usable.
    ''' </summary>
    Friend Function GuidToBOID(ByVal sg As Transactions.StorageGroup, ByVal BOGuid As String) As Long
        Dim dbrB As IDataReader = Nothing
        Try
            dbrB = sg.GetDataReader("SELECT Item_ID FROM tbw2Items WHERE Item_Guid='" & Replace(BOGuid, "'", "''") & "'")
            If dbrB.Read = True Then
                Return dbrB.GetValue(0)
            End If
        Finally
            If dbrB IsNot Nothing Then
                sg.CloseDataReader()
            End If
        End Try
        Throw New BW2Exception("Unknown Business Object GUID: " & BOGuid & " in Portal " & m_Guid)
    End Function

    ''' <summary>
    ''' Creates each missing directory along a path, one segment at a time, after converting
    ''' backslashes to slashes. With isFilePath the last segment is taken as a file name: for
    ''' "C:/app/bin/a.dll" it ensures "C:/app" and "C:/app/bin".
    ''' </summary>
    Private Sub AssertPathExists(ByVal path As String, Optional ByVal isFilePath As Boolean = False)
        Dim pp() As String = Split(Replace(path, "\", "/"), "/")
        Dim root As String = pp(0)
        Dim u As Integer = pp.GetUpperBound(0)
        If isFilePath = True Then u -= 1
        For i As Integer = 1 To u
            root &= "/" & pp(i)
            If Not System.IO.Directory.Exists(root) Then
                System.IO.Directory.CreateDirectory(root)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the portal ID, then deploys server files stored in the database. Each type-3 file
    ''' whose stored version beats versions.txt is written as name_new beside its target, and a
    ''' source/target line pair is added to a manifest. If anything changed, it writes
    ''' versions.txt_new, saves the manifest as /bin/filemove.txt and runs the replacer on it.
    ''' Errors are logged and rethrown.
    ''' </summary>
    Friend Sub UploadBrowserFiles()
        Dim sg As Transactions.StorageGroup = Me.m_StorageGroupInfo.Create(True)
        Try
            Dim dbr As IDataReader
            Try
                dbr = sg.GetDataReader("SELECT PortalInfo_ID FROM tbw2PortalInfo")
                If dbr.Read Then
                    Me.ID = dbr.GetValue(0)
                End If
            Finally
                sg.CloseDataReader()
            End Try

            ' Standalone mode only needs the portal ID; no files are deployed.
            If m_App.m_isStandalone = True Then Exit Sub

            ' Static locals are initialised once per Portal instance on first reach, so these GUID
            ' lookups hit the database only once.
            Static FileCheckSolutionID As Long = GuidToBOID(sg, "a7c63bd7-ce6a-40c9-825c-220ea34903b1")
            Static FileCheckPluginID As Long = GuidToBOID(sg, "fdd6c153-1360-46b2-b4cf-6d31648c4f6c")
            Dim dir As String = BW2Global.Application.StartupPath
            dir = dir.TrimEnd("\/".ToCharArray())
            Dim copier As String = dir & "/bin/BW2WebFileReplacer.exe"
            If File.Exists(copier) = False Then
                BW2Global.Application.logError("No file replacer found: /bin/BW2WebFileReplacer.exe")
                Exit Sub
            End If

            ' Each versions.txt line is "path;version", with keys normalised to forward slashes
            ' and lower case. Reading stops at the first empty line or any line not split into
            ' exactly two parts. versioncheck holds versions still to compare; newversions becomes
            ' the rewritten file.
            Dim versionfile As String = "/bin/versions.txt"
            Dim versioncheck As New Hashtable
            Dim newversions As New Hashtable
            If File.Exists(dir & versionfile) = True Then
                Using strm As New FileStream(dir & versionfile, FileMode.Open, FileAccess.Read)
                    Using sr As New StreamReader(strm)
                        Dim line As String = sr.ReadLine
                        Do Until line = ""
                            Dim s() As String = Split(line, ";")
                            If s.Length <> 2 Then Exit Do
                            Dim key As String = s(0)
                            If s(0).IndexOf("\"c) >= 0 Then key = Replace(key, "\", "/")
                            versioncheck(key.ToLower(System.Globalization.CultureInfo.InvariantCulture)) = s(1)
                            newversions(key.ToLower(System.Globalization.CultureInfo.InvariantCulture)) = s(1)
                            line = sr.ReadLine
                        Loop
                    End Using
                End Using
            Else
                BW2Global.Application.log("Version file not found")
            End If

            BW2Global.Application.log("Uploading files...")
            ' StreamOrder sorts rows of the solution with that GUID after all others. Since
            ' vcupdate lets only the first acting server-DLL row per file name decide, those rows
            ' apply only to names no earlier row handled.
            dbr = sg.GetDataReader("SELECT Stream_Stream0, Stream_Stream2, CASE WHEN Stream_BusinessSolution_Guid='d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7' THEN 1 ELSE 0 END AS StreamOrder FROM tbw2Streams WHERE Stream_BOID=" & FileCheckSolutionID & " ORDER BY StreamOrder")
            ' The manifest is built in memory and written to disk only if at least one file
            ' changed.
            Using mstrm As New MemoryStream
                Using sw As New StreamWriter(mstrm, System.Text.Encoding.UTF8)
                    Dim updatedSomething As Boolean = False
                    Dim uploadedfiles As New ArrayList
                    Dim fn As String
                    Dim vcupdate As New Hashtable
                    Do Until dbr.Read = False
                        Dim p As Hashtable = Database.GetStreamProperties(dbr.GetValue(0))
                        fn = CStr(p("Server_Filename"))
                        If fn = "" Then Throw New Exception("Invalid filename")
                        fn = Replace(fn, "\", "/")
                        ' A path under /data/objects/ whose next segment is exactly GUID length
                        ' (36 characters, putting the slash at index 50) has that segment replaced
                        ' with this portal's lower-case GUID.
                        If fn.StartsWith("/data/objects/", StringComparison.InvariantCultureIgnoreCase) AndAlso fn.IndexOf("/", 14) > 0 Then ' and guid
                            Dim t As Integer = fn.IndexOf("/", 14)
                            If t = 14 + (New System.Guid).ToString.Length Then
                                fn = "/Data/Objects/" & Me.Guid.ToLower(System.Globalization.CultureInfo.InvariantCulture) & fn.Substring(t)
                            End If
                        End If
                        ' Only file type 3 is compared and copied; rows of other types, and rows
                        ' with no stream in column 1, leave the disk untouched.
                        Dim isServerDll As Boolean = (CInt(p("CurrentFileType")) = 3)
                        If dbr.IsDBNull(1) Then
                        ElseIf isServerDll = True AndAlso Not vcupdate.ContainsKey(fn.ToLower(System.Globalization.CultureInfo.InvariantCulture)) Then
                            ' When versions.txt has an entry and CompareVersions of the stored
                            ' version against it gives zero or less, the recorded version is kept
                            ' and the file skipped. A missing entry always leads to a copy.
                            If CStr(versioncheck(fn.ToLower(System.Globalization.CultureInfo.InvariantCulture))) <> "" AndAlso Database.CompareVersions(CStr(p("CurrentSolutionVersion")), CStr(versioncheck(fn.ToLower(System.Globalization.CultureInfo.InvariantCulture)))) <= 0 Then
                                newversions(fn.ToLower(System.Globalization.CultureInfo.InvariantCulture)) = versioncheck(fn.ToLower(System.Globalization.CultureInfo.InvariantCulture))
                                versioncheck.Remove(fn.ToLower(System.Globalization.CultureInfo.InvariantCulture))
                                vcupdate(fn.ToLower(System.Globalization.CultureInfo.InvariantCulture)) = True
                            Else
                                ' The copy takes its bytes from the second stream's properties and
                                ' writes them to <path>_new, never over the live file.
                                newversions(fn.ToLower(System.Globalization.CultureInfo.InvariantCulture)) = p("CurrentSolutionVersion")

                                Dim p2 As Hashtable = Database.GetStreamProperties(dbr.GetValue(1))
                                BW2Global.Application.log("Uploading file: " & fn & " " & CStr(p("CurrentSolutionVersion")) & " replacing " & CStr(versioncheck(fn.ToLower(System.Globalization.CultureInfo.InvariantCulture))))
                                versioncheck.Remove(fn.ToLower(System.Globalization.CultureInfo.InvariantCulture))
                                uploadedfiles.Add(fn)
                                Dim fp As String = dir & fn
                                Dim r() As Byte = CType(p2("CurrentFileData"), Byte())
                                AssertPathExists(fp, True)
                                Using df As New FileStream(fp & "_new", FileMode.Create, FileAccess.Write)
                                    df.Write(r, 0, r.Length)
                                End Using
                                Dim fi As New FileInfo(fp & "_new")
                                ' The stored creation date is copied to the new file's timestamps;
                                ' a missing or unparsable date is ignored.
                                Try
                                    Dim d As Date = CDate(p("CurrentFileCreationDate"))
                                    fi.CreationTime = d
                                    fi.LastWriteTime = d
                                Catch
                                End Try
                                vcupdate(fn.ToLower(System.Globalization.CultureInfo.InvariantCulture)) = True

                                ' Manifest lines come in pairs, new file first and then target
                                ' path, and the replacer reads them from filemove.txt.
                                sw.WriteLine(fp & "_new")
                                sw.WriteLine(fp)
                                updatedSomething = True
                            End If
                        End If
                    Loop
                    If updatedSomething = True Then
                        AssertPathExists(dir & versionfile, True)
                        Using dfs As New FileStream(dir & versionfile & "_new", FileMode.Create, FileAccess.Write)
                            Using sw2 As New StreamWriter(dfs)
                                ' The whole merged version table is rewritten, including entries
                                ' not touched in this run.
                                For Each y As DictionaryEntry In newversions
                                    sw2.WriteLine(CStr(y.Key) & ";" & CStr(y.Value))
                                Next
                            End Using
                        End Using
                        uploadedfiles.Add(versionfile)
                        sw.WriteLine(dir & versionfile & "_new")
                        sw.WriteLine(dir & versionfile)

                        ' Closing the writer flushes it into the MemoryStream; ToArray still works
                        ' after that stream is closed.
                        sw.Close()
                        Dim tmpfilemove As String = dir & "/bin/filemove.txt"
                        AssertPathExists(tmpfilemove, True)
                        Using fs As New FileStream(tmpfilemove, FileMode.Create, FileAccess.Write, FileShare.Read)
                            Dim y As Byte() = mstrm.ToArray
                            fs.Write(y, 0, y.Length)
                        End Using
                        Try
                            Dim p As New Process
                            ' The manifest path is quoted, with any quote doubled, so a path with
                            ' spaces arrives as one argument.
                            p.StartInfo.Arguments = """" & Replace(tmpfilemove, """", """""") & """"
                            p.StartInfo.ErrorDialog = False
                            p.StartInfo.FileName = copier
                            p.StartInfo.UseShellExecute = False 'we still can't show the console window if we don't have administrative priviledges. security feature.
                            p.StartInfo.RedirectStandardError = True
                            p.Start()
                            ' Standard error is read to the end before WaitForExit, so a full pipe
                            ' cannot block the replacer while this thread waits on it.
                            Dim msg As String = p.StandardError.ReadToEnd
                            p.WaitForExit()
                            If msg Is Nothing Then msg = ""
                            msg = msg.Trim
                            ' The replacer exits 0 or -1; any code but 0 is an error (on
                            ' Linux the exit code is one byte, so -1 arrives as 255).
                            If p.ExitCode <> 0 Then
                                BW2Global.Application.logError("BW2WebFileReplacer.exe exited with error code " & p.ExitCode & vbNewLine & msg)
                            Else
                                BW2Global.Application.log("BW2WebFileReplacer.exe successfully replaced all files.")
                            End If
                            p.Close()

                        Catch ex As Exception
                            BW2Global.Application.logError(ex.Message)
                        End Try
                    Else
                        BW2Global.Application.log("All files lready up to date...")
                    End If
                End Using
            End Using
            BW2Global.Application.log("Update finished")
            ' Closes the reader of the upload query. The Finally closes the storage group on every
            ' path, including the early standalone and missing-replacer exits.
            sg.CloseDataReader()
        Catch ex As Exception
            BW2Global.Application.logError(ex.Message)
            Throw
        Finally
            sg.Close()
        End Try
    End Sub

    Friend ReadOnly Property ServerEvents() As ServerEvents
        Get
            Return m_ServerEvents
        End Get
    End Property

    Friend ReadOnly Property Application() As Application
        Get
            Return m_App
        End Get
    End Property

    Friend ReadOnly Property StorageGroupInfo() As Transactions.StorageGroupInfo
        Get
            Return m_StorageGroupInfo
        End Get
    End Property

    Friend ReadOnly Property Guid() As String
        Get
            Return m_Guid
        End Get
    End Property

    ''' <summary>
    ''' Traffic byte counts that each stat tick takes, resets to 0 and writes as Traffic_In and
    ''' Traffic_Out.
    ''' </summary>
    Friend m_Count_Bytes_In As Long
    Friend m_Count_Bytes_Out As Long

    ''' <summary>
    ''' This portal's sessions; locked while the stat tick scans them and while Dispose removes them
    ''' from the application table.
    ''' </summary>
    Friend m_Sessions As New Hashtable
    Friend m_Name As String = ""
    Friend m_DBName As String = ""
    Friend m_isrunning As Boolean = False
    Private m_CurrentProcessors As Integer = 0
    Private m_CurrentUsersConcurrent As Integer = 0
    Private m_CurrentUsersNamed As Integer = 0
    Private m_ServerInfo As String = ""
    ''' <summary>
    ''' Free-form per-portal values behind the Item property.
    ''' </summary>
    Friend m_items As New Hashtable

    ''' <summary>
    ''' Appends a line to the server log table in its own transaction, with session ID 0 and this
    ''' machine's name. Any failure is swallowed, so logging never throws to the caller.
    ''' </summary>
    Friend Sub ServerLog(ByVal logLine As String, ByVal type As ServerLogType)
        Dim sg As Transactions.StorageGroup = Nothing
        Try
            sg = CreateStorageGroup(True)
            Dim servername As String = Environment.MachineName
            sg.Begin()
            sg.Execute("INSERT INTO tpelriVexLog (ServerLog_Text,ServerLog_Session_ID,ServerLog_Type,ServerLog_ServerName) VALUES (" &
                "@1," & 0 & "," & CInt(type) & ",@2" &
                ")", StorageRestriction.Unrestricted, logLine, servername)
            sg.Commit()
        Catch exx As Exception
        Finally
            Try
                sg.Close()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Stops the portal if it is running, then releases the timers, events and sessions again. On
    ''' Error Resume Next lets each step run even if an earlier one fails.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        On Error Resume Next
        If m_isrunning = True Then
            StopPortal()
        End If
        If m_ServerEvents IsNot Nothing Then
            m_ServerEvents.Dispose()
        End If
        SyncLock Me
            If m_DailyTimer IsNot Nothing Then
                m_DailyTimer.Dispose()
            End If
            m_DailyTimer = Nothing
            If m_StatTimer IsNot Nothing Then
                m_StatTimer.Dispose()
            End If
            m_StatTimer = Nothing
        End SyncLock
        ' Takes the application's session lock before this portal's; code that needs both should
        ' nest them in the same order. Each of this portal's sessions is removed from the
        ' application table by its GUID.
        SyncLock m_App.m_Sessions
            SyncLock m_Sessions
                For Each de As DictionaryEntry In m_Sessions
                    Dim s As Session = CType(de.Value, Session)
                    m_App.m_Sessions.Remove(s.m_Guid)
                    s = Nothing
                Next
                m_Sessions.Clear()
            End SyncLock
        End SyncLock
        m_items.Clear()
        m_items = Nothing
        m_ServerEvents = Nothing
        m_StorageGroupInfo = Nothing
        m_App = Nothing
        m_Guid = Nothing
    End Sub

    ''' <summary>
    ''' Inserts a server event row, where Long.MaxValue marks an absent ID and becomes NULL. The
    ''' filter is stored only when 1 to 32 characters long and the data only when non-empty, both as
    ''' numbered parameters. Errors are logged, not thrown, so a failed event does not abort the
    ''' caller's work in the same storage group.
    ''' </summary>
    Friend Sub PostServerEvent(ByVal sg As Transactions.StorageGroup, ByVal eventtype As ServerEventEnum, Optional ByVal Item_ID As Long = Long.MaxValue, Optional ByVal Item_BOID As Long = Long.MaxValue, Optional ByVal Source_ID As Long = Long.MaxValue, Optional ByVal Destination_ID As Long = Long.MaxValue, Optional ByVal filter As String = "", Optional ByVal sessionID As Long = Long.MaxValue, Optional ByVal data As String = "")
        Try
            Dim sql As String = "INSERT INTO tpelriVexEvents (ServerEvent_Type_ID, ServerEvent_Item_ID, ServerEvent_Item_BOID, ServerEvent_Source_ID, ServerEvent_Destination_ID, ServerEvent_Session_ID"
            If filter <> "" AndAlso filter.Length <= 32 Then
                sql &= ", ServerEvent_Filter_Text"
            End If
            If data <> "" Then
                sql &= ", ServerEvent_Data"
            End If
            sql &= ") VALUES ("
            sql &= CInt(eventtype) & ","
            If Item_ID = Long.MaxValue Then
                sql &= "NULL,"
            Else
                sql &= Item_ID & ","
            End If
            ' Item_BOID is written only when given; every other case yields NULL.
            If Item_BOID < Long.MaxValue Then
                sql &= Item_BOID & ","
            ElseIf Item_ID = Long.MaxValue Then
                sql &= "NULL,"
            Else
                sql &= "NULL,"
            End If
            If Source_ID < Long.MaxValue Then
                sql &= Source_ID & ","
            Else
                sql &= "NULL,"
            End If
            If Destination_ID < Long.MaxValue Then
                sql &= Destination_ID & ","
            Else
                sql &= "NULL,"
            End If
            If sessionID < Long.MaxValue Then
                sql &= CStr(sessionID)
            Else
                sql &= "NULL"
            End If
            ' Parameters are numbered by position: a filter plus data gives ",@1,@2", and data
            ' alone gives ",@1".
            Dim prms() As Object = New Object() {}
            If filter <> "" AndAlso filter.Length <= 32 Then
                ReDim Preserve prms(prms.Length)
                prms(prms.GetUpperBound(0)) = filter
                sql &= ",@" & prms.Length
            End If
            If data <> "" Then
                ReDim Preserve prms(prms.Length)
                prms(prms.GetUpperBound(0)) = data
                sql &= ",@" & prms.Length
            End If
            sql &= ")"
            sg.Execute(sql, StorageRestriction.Unrestricted, prms)
        Catch ex As Exception
            BW2Global.Application.logError("PostServerEvent: " & ex.Message & vbNewLine & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Records a mutation in the caller's storage group: a mutation row, a cache-update row, then
    ''' an update of the item row.
    ''' </summary>
    Friend Sub WriteMutation(ByVal sg As Transactions.StorageGroup, ByVal itemID As Long, ByVal boid As Long, ByVal MutType As DBMutationType, Optional ByVal TrackMutationType As TrackMutationType = TrackMutationType.Version)
        sg.Execute("INSERT INTO tbw2Mutations (Mutation_Item_ID, Mutation_Item_BOID, Mutation_Session_ID, Mutation_CacheRelated, Mutation_Type ) VALUES (" & itemID & "," & boid & "," & 0 & "," & 1 & "," & CInt(MutType) & ")")
        ' @@IDENTITY is read straight after the mutation insert, before any other insert, so it
        ' reflects that row; its value becomes the item's version.
        Dim version As Long = CLng(DbReadScalar("SELECT @@IDENTITY", sg))
        sg.Execute("INSERT INTO tbw2CacheUpdates (CacheUpdate_Item_ID, CacheUpdate_Item_BOID, CacheUpdate_MutationType) VALUES (" & itemID & ", " & boid & ", " & CByte(MutType) & ")")
        Dim sql As String
        ' An insert only stamps the item's version. Other mutation types always bump
        ' Item_Mutations. LastMutationOnly also sets the date, and Version (the default)
        ' additionally stamps the version.
        If MutType = DBMutationType.Create Then
            sql = "UPDATE tbw2Items SET Item_Version = " & version & " WHERE Item_ID = " & itemID
        Else
            Select Case TrackMutationType
                Case TrackMutationType.None, TrackMutationType.NoTracking
                    sql = "UPDATE tbw2Items SET Item_Mutations = Item_Mutations + 1"
                Case TrackMutationType.LastMutationOnly
                    sql = "UPDATE tbw2Items SET Item_MutationDate = GetDate(), Item_Mutation_Session_ID = " & 0 & ", Item_Mutations = Item_Mutations + 1"
                Case Else
                    sql = "UPDATE tbw2Items SET Item_Version = " & version & ", Item_MutationDate = GetDate(), Item_Mutation_Session_ID = " & 0 & ", Item_Mutations = Item_Mutations + 1"
            End Select
            sql &= " WHERE Item_ID = " & itemID
        End If
        If sql <> "" Then
            sg.Execute(sql)
        End If
    End Sub

    ''' <summary>
    ''' Writes one statistic row with the time truncated to the minute, so 12:01:05.3 is stored as
    ''' 12:01:00. The value is concatenated as text, and the invariant culture set on the timer
    ''' thread keeps its decimal point. Failures are logged with the full statement and rethrown.
    ''' </summary>
    Private Sub WriteStat(ByVal sg As Transactions.StorageGroup, ByVal tstamp As Date, ByVal CounterType As Short, ByVal value As Double)
        Dim ds As String = Database.ToSQLString(New Date(tstamp.Ticks - tstamp.Ticks Mod 600000000L), DataTypeEnum.tDate)
        Try
            sg.Execute("INSERT INTO tpelriVexStatistics (ServerStatistic_Date,ServerStatistic_ServerName,ServerStatistic_CounterType,ServerStatistic_Value) VALUES (" & ds & ",@1," & CInt(CounterType) & "," & value & ")", StorageRestriction.Unrestricted, Environment.MachineName.ToLower(System.Globalization.CultureInfo.InvariantCulture))
        Catch ex As Exception
            BW2Global.Application.logError("Failed: INSERT INTO tpelriVexStatistics (ServerStatistic_Date,ServerStatistic_ServerName,ServerStatistic_CounterType,ServerStatistic_Value) VALUES (" & ds & ",@1," & CInt(CounterType) & "," & value & ") with @1=" & Environment.MachineName.ToLower(System.Globalization.CultureInfo.InvariantCulture))
            BW2Global.Application.logError(ex.GetType.Name & ": " & ex.Message & vbNewLine & ex.StackTrace)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Like WriteStat, but the value is an SQL expression inserted verbatim, so a subquery can
    ''' supply it.
    ''' </summary>
    Private Sub WriteStatSQL(ByVal sg As Transactions.StorageGroup, ByVal tstamp As Date, ByVal CounterType As Short, ByVal SQLStatement As String)
        Dim ds As String = Database.ToSQLString(New Date(tstamp.Ticks - tstamp.Ticks Mod 600000000L), DataTypeEnum.tDate)
        sg.Execute("INSERT INTO tpelriVexStatistics (ServerStatistic_Date,ServerStatistic_ServerName,ServerStatistic_CounterType,ServerStatistic_Value) VALUES (" & ds & ",@1," & CInt(CounterType) & "," & SQLStatement & ")", StorageRestriction.Unrestricted, Environment.MachineName.ToLower(System.Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' Each tick refreshes server info, writes counters and stamps live ticks for sessions used
    ''' since the last tick. It then ends sessions with no live tick for 20 minutes, releasing their
    ''' locks and license leases.
    ''' </summary>
    Private Sub m_StatTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_StatTimer.Elapsed
        If m_StatTimer_Processing = True Then Return
        Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture
        Dim sg As Transactions.StorageGroup = Nothing
        Try
            m_StatTimer_Processing = True
            SyncLock Me
                ' After StopPortal the timer is Nothing or m_isrunning is false, so a late tick
                ' exits here. The first tick comes on the minute-aligned start interval; from then
                ' on the timer fires every 60 s.
                If m_StatTimer Is Nothing OrElse m_isrunning = False Then Exit Sub
                If m_StatTimer.Interval <> 60000 Then
                    m_StatTimer.Interval = 60000
                End If
            End SyncLock
            sg = m_StorageGroupInfo.Create(True)
            If m_App.m_isStandalone = False Then
                sg.Begin()
                UpdateServerInfo(sg)
                sg.Commit()
            End If
            Dim dbr As IDataReader = Nothing
            Dim de As DictionaryEntry
            Dim accessedIDs As System.Text.StringBuilder
            Dim deadSessions As ArrayList
            Dim guids As String
            ' Standalone mode trims the log to its newest 10000 rows on every tick; elsewhere the
            ' daily timer does this.
            If m_App.m_isStandalone = True Then
                Try
                    sg.Begin()
                    sg.CommandTimeout = 5 * 60 ' 5 minutes
                    sg.Execute("DELETE FROM tpelriVexLog WHERE (ServerLog_Date < (SELECT MIN(ServerLog_Date) AS d FROM (SELECT TOP 10000 ServerLog_Date FROM tpelriVexLog ORDER BY ServerLog_Date DESC) tp))")
                    sg.Commit()
                Catch ex As Exception
                    BW2Global.Application.log("Daily processing 'ServerLog cleanup' failed: " & ex.Message)
                End Try
            End If
            sg.Begin()
            If m_App.m_isStandalone = False Then
                ' Each counter is read and reset before the statistics are written.
                Dim generated As Long = m_ServerEvents.m_Count_ServerEvents_Generated
                Dim sent As Long = m_ServerEvents.m_Count_ServerEvents_Sent
                m_ServerEvents.ResetCounts()
                WriteStat(sg, e.SignalTime, CounterType.ServerEvents_Generated, generated)
                WriteStat(sg, e.SignalTime, CounterType.ServerEvents_Sent, sent)
                Dim bytesIn As Long = m_Count_Bytes_In
                m_Count_Bytes_In = 0
                Dim bytesOut As Long = m_Count_Bytes_Out
                m_Count_Bytes_Out = 0
                dbr = sg.GetDataReader("SELECT COUNT(*) AS Cnt FROM tbw2Sessions WHERE Session_End IS NULL")
                ' Stays -1 if the count query returns no row, and then no UserSessions statistic
                ' is written.
                Dim sessionCount As Long = -1
                If dbr.Read Then
                    sessionCount = CLng(dbr.GetValue(0))
                End If
                sg.CloseDataReader()
                If sessionCount >= 0 Then
                    WriteStat(sg, e.SignalTime, CounterType.UserSessions, sessionCount)
                End If
                WriteStat(sg, e.SignalTime, CounterType.Traffic_In, bytesIn)
                WriteStat(sg, e.SignalTime, CounterType.Traffic_Out, bytesOut)
            End If
            accessedIDs = New System.Text.StringBuilder
            SyncLock m_Sessions
                For Each de In m_Sessions
                    ' ResetAccessed's result decides whether the session's ID joins the comma
                    ' list, such as "12,15", used in a single UPDATE.
                    Dim accessed As Boolean = CType(de.Value, Session).ResetAccessed()
                    If m_App.Verbose Then
                        BW2Global.Application.log("Session(" & CType(de.Value, Session).m_ID & ").Accessed=" & accessed.ToString)
                    End If
                    If accessed Then
                        If accessedIDs.Length > 0 Then
                            accessedIDs.Append(","c)
                        End If
                        accessedIDs.Append(CStr(CType(de.Value, Session).m_ID))
                    End If
                Next
            End SyncLock
            If accessedIDs.Length > 0 Then
                sg.Execute("UPDATE tbw2Sessions SET Session_LiveTickDate=getdate() WHERE Session_End IS NULL AND Session_ID IN (" & accessedIDs.ToString & ")")
                If m_App.Verbose Then
                    BW2Global.Application.log("UPDATE tbw2Sessions SET Session_LiveTickDate=getdate() WHERE Session_End IS NULL AND Session_ID IN (" & accessedIDs.ToString & ")")
                End If
            End If
            sg.Commit()
            sg.Begin()
            ' Open sessions whose live tick is over 20 minutes old count as dead. Their ID, GUID
            ' and user are kept, and their GUIDs are quoted into a list for the queries below.
            dbr = sg.GetDataReader("SELECT Session_ID, Session_Guid, Session_User_ID FROM tbw2Sessions WHERE Session_End IS NULL AND Session_LiveTickDate < dateadd(minute,-20,getdate())")
            deadSessions = New ArrayList
            guids = ""
            Do While dbr.Read
                deadSessions.Add(New Object() {dbr(0), dbr(1), dbr(2)})
                If guids <> "" Then
                    guids &= ","
                End If
                guids &= "'" & dbr(1).ToString & "'"
            Loop
            sg.CloseDataReader()
            If guids <> "" Then
                ' Already-ended rows sharing a GUID with a dead session are removed from the
                ' application's in-memory sessions.
                dbr = sg.GetDataReader("SELECT Session_ID FROM tbw2Sessions WHERE Session_End IS NOT NULL AND Session_Guid IN (" & guids & ")")
                Do While dbr.Read
                    Me.Application.RemoveSession(CLng(dbr(0)))
                Loop
                sg.CloseDataReader()
            End If
            ' In one transaction, posts an unlock event for each lock not marked to survive
            ' session close, then a logout event filtered SessionKilled_NoLiveTicks per dead
            ' session. Each session is then ended and its locks and license leases deleted.
            If deadSessions.Count > 0 Then
                dbr = sg.GetDataReader("SELECT ItemLock_Item_ID,ItemLock_Item_BOID,Session_User_ID,Session_ID FROM tbw2ItemsLocks, tbw2Sessions WHERE ItemLock_Session_Guid IN (" & guids & ") AND ItemLock_SurviveSessionClose=0 AND Session_Guid=ItemLock_Session_Guid")
                Dim locks As New ArrayList
                Do While dbr.Read
                    locks.Add(New Object() {dbr(0), dbr(1), dbr(2), dbr(3)})
                Loop
                sg.CloseDataReader()
                Dim i As Integer
                Dim lockInfo() As Object
                For i = 0 To locks.Count - 1
                    lockInfo = CType(locks(i), Object())
                    PostServerEvent(sg, ServerEventEnum.UnlockEvent, CLng(lockInfo.GetValue(0)), CLng(lockInfo.GetValue(1)), CLng(lockInfo.GetValue(2)), Long.MaxValue, "", CLng(lockInfo.GetValue(3)), "")
                    lockInfo = Nothing
                Next
                For i = 0 To deadSessions.Count - 1
                    Dim sessionInfo() As Object = CType(deadSessions(i), Object())
                    PostServerEvent(sg, ServerEventEnum.LogoutEvent, Long.MaxValue, Long.MaxValue, Long.MaxValue, Long.MaxValue, "SessionKilled_NoLiveTicks", CLng(sessionInfo.GetValue(0)), "")
                    sg.Execute("UPDATE tbw2Sessions SET Session_End=getdate(), Session_EndedBy_Session_Guid=Session_Guid WHERE Session_ID=" & CStr(sessionInfo.GetValue(0)))
                    sg.Execute("DELETE FROM tbw2ItemsLocks WHERE ItemLock_Session_Guid='" & sessionInfo.GetValue(1).ToString & "' AND ItemLock_SurviveSessionClose=0")
                    sg.Execute("DELETE FROM tbw2LicensesLeases WHERE LicenseLease_Session_Guid = '" & sessionInfo.GetValue(1).ToString & "'")
                    sessionInfo = Nothing
                Next
                sg.Commit()
            Else
                ' With no dead sessions this transaction has only read data, so it is rolled back.
                sg.Rollback()
            End If
            sg.Close()
            sg = Nothing
        Catch ex As Exception
            BW2Global.Application.logError("StatTimer.Elapsed: " & ex.Message & vbNewLine & ex.StackTrace)
        Finally
            ' On error the storage group is closed here, and the busy flag is always cleared so
            ' the next tick can run.
            Try
                If sg IsNot Nothing Then
                    sg.Close()
                    sg = Nothing
                End If
            Catch exx As Exception
            End Try
            m_StatTimer_Processing = False
        End Try
    End Sub

    ''' <summary>
    ''' Serialises a string table as an Int32 count followed by length-prefixed key and value
    ''' strings; values pass through CStr, so numbers come back as strings. With a key,
    ''' CryptoProvider compresses the bytes, encrypts them with AES and authenticates them with
    ''' HMAC-SHA256.
    ''' </summary>
    Friend Shared Function WriteHashTable(ByVal ht As Hashtable, Optional ByVal key As Byte() = Nothing) As Byte()
        Dim de As DictionaryEntry
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        bw.Write(ht.Count)
        Dim result As Byte()
        For Each de In ht
            bw.Write(CStr(de.Key))
            bw.Write(CStr(de.Value))
        Next
        result = ms.ToArray
        bw.Close()
        ms.Close()
        If key IsNot Nothing Then
            result = New CryptoProvider().Encrypt(result, key, EncryptionMethod.Aes, CompressionMethod.DeflateCompression, MessageAuthenticationMethod.HmacSha256)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reverses WriteHashTable: decrypts when a key is given, then reads count key/value string
    ''' pairs. A count of 0 gives an empty table.
    ''' </summary>
    Friend Shared Function ReadHashTable(ByVal b As Byte(), Optional ByVal key As Byte() = Nothing) As Hashtable
        Dim ht As New Hashtable
        If key IsNot Nothing Then
            b = New CryptoProvider().Decrypt(b, key)
        End If
        Dim ms As New MemoryStream(b, False)
        Dim br As New BinaryReader(ms)
        Dim count As Integer = br.ReadInt32
        Do While count > 0
            Dim k As String = br.ReadString
            Dim v As String = br.ReadString
            ht(k) = v
            count -= 1
        Loop
        br.Close()
        ms.Close()
        Return ht
    End Function

    ''' <summary>
    ''' Logs the license details, then stores an encrypted snapshot. It holds active users, today's
    ''' peak UserSessions statistic, the previous state's ID, processors in this process's affinity
    ''' mask, the machine name and today's date in ticks.
    ''' </summary>
    Friend Sub WriteServerState()
        Dim sg As Transactions.StorageGroup = m_StorageGroupInfo.Create(True)
        BW2Global.Application.log("Checking license...")
        Dim dbr As IDataReader
        Dim ht As New Hashtable
        LicenseChecker.Initialize(m_App, sg)
        Dim data As Byte()
        Dim lc As LicenseChecker = LicenseChecker.Instance
        If lc IsNot Nothing Then
            BW2Global.Application.log("License-Type:     " & lc.LicenseInfo.Description)
            BW2Global.Application.log("Grace Period:     " & lc.LicenseInfo.GracePeriodDays.ToString)
            BW2Global.Application.log("Valid From:       " & Format(lc.LicenseInfo.ValidFrom, "Short Date"))
            BW2Global.Application.log("Valid To:         " & Format(lc.LicenseInfo.ValidTo, "Short Date"))
            BW2Global.Application.log("Portal Guid:      " & Format(lc.LicenseInfo.LicensePortalGuid.ToString, ""))
            BW2Global.Application.log("License State:    " & [Enum].GetName(GetType(LicenseState), lc.LicenseInfo.GetLincenseState))
        Else
            BW2Global.Application.log("License State:    " & LicenseState.Unknown.ToString)
        End If
        sg.Begin()
        dbr = sg.GetDataReader("SELECT COALESCE(COUNT(User_ID),0) FROM tbw2Users WHERE User_Active=1")
        If dbr.Read Then
            ht("ActiveUsers") = CLng(dbr.GetValue(0))
        End If
        sg.CloseDataReader()
        ' Style 102 renders dates as yyyy.mm.dd, so this compares calendar days and takes today's
        ' highest per-minute session count.
        dbr = sg.GetDataReader("SELECT COALESCE(MAX(ServerStatistic_Value),0) AS Cnt FROM tpelriVexStatistics WHERE ServerStatistic_CounterType=" & CInt(CounterType.UserSessions) & " AND CONVERT(nchar,ServerStatistic_Date,102) = CONVERT(nchar,getdate(),102)")
        Dim sessions As Long = 0
        If dbr.Read AndAlso Not dbr.IsDBNull(0) Then
            sessions = CLng(dbr.GetValue(0))
        End If
        sg.CloseDataReader()
        ht("Sessions") = sessions
        Dim previousID As Long = 0
        dbr = sg.GetDataReader("SELECT COALESCE(MAX(ServerState_ID),0) FROM tpelriVexStates")
        If dbr.Read AndAlso Not dbr.IsDBNull(0) Then
            previousID = CLng(dbr.GetValue(0))
        End If
        sg.CloseDataReader()
        Dim affinity As Long = Process.GetCurrentProcess.ProcessorAffinity.ToInt64
        Dim processors As Integer = 0
        ' Counts set bits in the affinity mask: 11 (binary 1011) gives 3 processors.
        Do While affinity <> 0
            If (affinity And 1) <> 0 Then
                processors += 1
            End If
            affinity \= 2
        Loop
        ht("Processors") = processors
        ht("MachineName") = Environment.MachineName
        ht("Date") = Date.Today.Ticks
        ht("Previous_ID") = previousID
        ' Encrypted with CryptoProvider.PublicKey and stored as a binary parameter.
        data = WriteHashTable(ht, CryptoProvider.PublicKey())
        sg.Execute("INSERT INTO tpelriVexStates (ServerState_Data) VALUES (@1)", StorageRestriction.Unrestricted, data)
        sg.Commit()
    End Sub

    ''' <summary>
    ''' Creates the five counters only if the CPU counter is missing. A success resets m_regPC_count
    ''' to 0.
    ''' </summary>
    Private Sub RegisterPerformanceCounters()
        If pc_cpu Is Nothing Then
            ' After a failure the count is 1 and rises with each call; when it reaches 10,
            ' creation is tried again.
            If m_regPC_count Mod 10 = 0 Then
                Try
                    pc_cpu = New PerformanceCounter("Processor", "% Processor Time", "_Total")
                    pc_mem = New PerformanceCounter("Memory", "Available MBytes")
                    pc_mem_pg = New PerformanceCounter("Memory", "Pages/sec")
                    pc_disk = New PerformanceCounter("PhysicalDisk", "% Disk Time", "_Total")
                    pc_cpu_wp = New PerformanceCounter("Process", "% Processor Time", Process.GetCurrentProcess.ToString)
                    m_regPC_count = 0
                Catch
                    If pc_cpu IsNot Nothing Then pc_cpu.Dispose()
                    pc_cpu = Nothing
                    m_regPC_count += 1
                End Try
            Else
                m_regPC_count += 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Outside standalone mode, inserts or refreshes this machine's row, keyed by its lower-case
    ''' name, then fills it through UpdateServerInfo in the same transaction.
    ''' </summary>
    Private Sub RegisterServerInfo()
        If m_App.m_isStandalone = False Then
            BW2Global.Application.log("Registering server...: " & Environment.MachineName.ToLower(System.Globalization.CultureInfo.InvariantCulture))
            RegisterPerformanceCounters()
            Dim sg As Transactions.StorageGroup = m_StorageGroupInfo.Create(True)
            Try
            sg.Begin()
            Dim exists As Boolean = sg.GetDataReader("SELECT ServerInfo_ServerName FROM tpelriVexInfos WHERE ServerInfo_ServerName='" & Replace(Environment.MachineName.ToLower(System.Globalization.CultureInfo.InvariantCulture), "'", "''") & "'").Read
            sg.CloseDataReader()
            If exists Then
                sg.Execute("UPDATE tpelriVexInfos SET ServerInfo_LiveTickDate=getdate() WHERE ServerInfo_ServerName='" & Replace(Environment.MachineName.ToLower(System.Globalization.CultureInfo.InvariantCulture), "'", "''") & "'")
            Else
                sg.Execute("INSERT INTO tpelriVexInfos (ServerInfo_ServerName, ServerInfo_LiveTickDate) VALUES (@1,getdate())", StorageRestriction.Unrestricted, Environment.MachineName.ToLower(System.Globalization.CultureInfo.InvariantCulture))
            End If
            UpdateServerInfo(sg)
            sg.Commit()
            Finally
                sg.Close()
            End Try
        End If
    End Sub

    Private Sub UnregisterServerInfo()
        On Error Resume Next
        ' The server's row in tpelriVexInfos is not deleted here. Any server's
        ' UpdateServerInfo removes it once its live tick is over 3 minutes old.
        If m_App.m_isStandalone = False Then
            BW2Global.Application.log("Unregistering server...: " & Environment.MachineName.ToLower(System.Globalization.CultureInfo.InvariantCulture))
            ' A counter left Nothing by a failed creation raises an error here, which On Error
            ' Resume Next skips.
            pc_cpu.Dispose()
            pc_mem.Dispose()
            pc_mem_pg.Dispose()
            pc_disk.Dispose()
            pc_cpu_wp.Dispose()
            pc_cpu = Nothing
            pc_mem = Nothing
            pc_mem_pg = Nothing
            pc_disk = Nothing
            pc_cpu_wp = Nothing
        End If
    End Sub

    Public ReadOnly Property IsMaster() As Boolean
        Get
            Return m_isMaster
        End Get
    End Property

    ''' <summary>
    ''' Sum of processors over all registered servers, as last computed by UpdateServerInfo.
    ''' </summary>
    Public ReadOnly Property GetCurrentProcessors() As Integer
        Get
            Return m_CurrentProcessors
        End Get
    End Property
    Public ReadOnly Property GetCurrentUsersNamed() As Integer
        Get
            Return m_CurrentUsersNamed
        End Get
    End Property

    Public ReadOnly Property GetCurrentUsersConcurrent() As Integer
        Get
            Return m_CurrentUsersConcurrent
        End Get
    End Property

    ''' <summary>
    ''' One entry per registered server, tagged " (Master)" or " (IsFileServer)" by
    ''' UpdateServerInfo.
    ''' </summary>
    Public ReadOnly Property GetServerInfo() As String()
        Get
            Return Split(m_ServerInfo, vbNewLine)
        End Get
    End Property

    ''' <summary>
    ''' Setting Nothing removes the key. Reading a missing key yields Nothing, which CBool in
    ''' UpdateServerInfo treats as False.
    ''' </summary>
    Public Property Item(ByVal key As String) As Object
        Get
            Return m_items(key)
        End Get
        Set(ByVal Value As Object)
            If Value Is Nothing Then
                m_items.Remove(key)
            Else
                m_items(key) = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs three batched deletes, each group in its own Try so one failure does not skip the rest.
    ''' It removes cache updates except each item's newest, log rows older than 7 days, and then log
    ''' rows beyond the newest 10000.
    ''' </summary>
    Private Sub DailyProcessing()
        Dim sg = m_StorageGroupInfo.Create(True)
        Try
            ' Delete all the cached items except the latest update
            Dim deleteSql As String = $"DELETE TOP ({CleanupBacthSize})
FROM tbw2CacheUpdates WHERE CacheUpdate_ID IN 
 (SELECT CacheUpdate_ID FROM tbw2CacheUpdates Y WHERE CacheUpdate_ID < 
    (SELECT MAX(X.CacheUpdate_ID) FROM tbw2CacheUpdates X WHERE X.CacheUpdate_Item_ID = Y.CacheUpdate_Item_ID)
 )"
            PerformCleanupInBatches(sg, deleteSql)
        Catch ex As Exception
            BW2Global.Application.log("Daily processing 'CacheUpdate cleanup' failed: " & ex.Message)
        End Try

        Try
            Dim deleteSql As String = $"DELETE TOP ({CleanupBacthSize})
FROM tpelriVexLog
WHERE ServerLog_Date < DateAdd(DAY, -7, GETDATE())"
            PerformCleanupInBatches(sg, deleteSql)

            deleteSql = $"DELETE TOP({CleanupBacthSize})
FROM tpelriVexLog
WHERE ServerLog_Date < (SELECT MIN(ServerLog_Date) AS d FROM (SELECT TOP 10000 ServerLog_Date FROM tpelriVexLog ORDER BY ServerLog_Date DESC) tp)"
            PerformCleanupInBatches(sg, deleteSql)
        Catch ex As Exception
            BW2Global.Application.log("Daily processing 'ServerLog cleanup' failed: " & ex.Message)
        End Try
        Try
            sg.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Repeats the statement, one transaction per batch, until a batch removes fewer than
    ''' CleanupBacthSize rows. 2500 matching rows take batches of 1000, 1000 and 500; exactly 2000
    ''' rows need a third, empty batch.
    ''' </summary>
    Private Sub PerformCleanupInBatches(ByVal sg As Transactions.StorageGroup, ByVal deleteSql As String)
        Dim affectedRowCount As Integer = CleanupBacthSize
        Do While affectedRowCount = CleanupBacthSize
            sg.Begin()
            sg.CommandTimeout = 5 * 60 ' 5 minutes
            sg.Execute(deleteSql)
            sg.Commit()

            affectedRowCount = sg.AffectedRowCount
        Loop
    End Sub

    ''' <summary>
    ''' Archives unarchived statistics from before midnight 31 days ago, one day per transaction.
    ''' For each day it inserts one archived row per server and counter type, then deletes that
    ''' day's originals by ID range.
    ''' </summary>
    Private Sub CleanupServerStatistics()
        Dim sg = Me.m_StorageGroupInfo.Create(True)
        sg.CommandTimeout = 5 * 60 ' 5 minutes
        Try
            Dim daysWithData As New List(Of (DateTime As Date, MinId As Long, MaxId As Long, CountOnDay As Integer))
            Dim sql As String = "SELECT DATEADD(DAY, DATEDIFF(DAY, 0,ServerStatistic_Date), 0) AS StatisticsDay
, MIN(ServerStatistic_ID) AS MinId
, MAX(ServerStatistic_ID) AS MaxId
, COUNT(*) AS CountOnDay
FROM tpelriVexStatistics
WHERE ServerStatistic_Date < DATEADD(DAY, DATEDIFF(DAY, 31, GETDATE()), 0) AND ServerStatistic_Archived = 0
GROUP BY DATEADD(DAY, DATEDIFF(DAY, 0,ServerStatistic_Date), 0)
ORDER BY StatisticsDay"
            Dim dbr = sg.GetDataReader(sql)
            Do While dbr.Read()
                daysWithData.Add((CDate(dbr.GetValue(0)), CLng(dbr.GetValue(1)), CLng(dbr.GetValue(2)), CInt(dbr.GetValue(3))))
            Loop
            sg.CloseDataReader()

            If daysWithData.Count > 0 Then
                Dim rowsArchived As Integer = 0
                Dim minDate As DateTime = daysWithData.First().DateTime
                Dim maxDate As DateTime = daysWithData.Last().DateTime
                For Each dayData In daysWithData

                    sg.Begin()

                    Dim sqlCondition As String = $" ServerStatistic_ID >= {dayData.MinId} AND ServerStatistic_ID <= {dayData.MaxId} AND ServerStatistic_Archived = 0"
                    ' UserSessions (type 1) keeps the day's maximum and other counters are summed.
                    ' The inserted rows carry Archived = 1, so the delete condition below never
                    ' matches them.
                    sg.Execute($"INSERT INTO tpelriVexStatistics (ServerStatistic_Date, ServerStatistic_ServerName, ServerStatistic_CounterType, ServerStatistic_Value, ServerStatistic_Archived)
SELECT DATEADD(DAY, DATEDIFF(DAY, 0,ServerStatistic_Date), 0) AS StatisticsDay, ServerStatistic_ServerName, ServerStatistic_CounterType, 
        CASE WHEN ServerStatistic_CounterType = 1 THEN COALESCE(MAX(ServerStatistic_Value),0) ELSE COALESCE(SUM(ServerStatistic_Value),0) END AS Value, 
        1 AS ServerStatistic_Archived
FROM tpelriVexStatistics
WHERE {sqlCondition}
GROUP BY DATEADD(DAY, DATEDIFF(DAY, 0,ServerStatistic_Date), 0), ServerStatistic_ServerName, ServerStatistic_CounterType")

                    sg.Execute($"DELETE FROM tpelriVexStatistics WHERE {sqlCondition}")

                    sg.Commit()

                    ' CountOnDay comes from the first query and is only used for the log line.
                    rowsArchived += dayData.CountOnDay
                Next

                BW2Global.Application.log($"Archived {rowsArchived} statistic rows between {minDate:yyyy-MM-dd} and {maxDate:yyyy-MM-dd}")
            End If
        Finally
            sg.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs once a day: it sets itself up for the next day, then cleans the cache and log, writes a
    ''' new state record and archives statistics. Each step is guarded so one failure does not stop
    ''' the next. Standalone mode returns before the timer is started again, so this one-shot timer
    ''' does not fire again there.
    ''' </summary>
    Private Sub m_DailyTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_DailyTimer.Elapsed
        If m_dailyProcessing = True Then Return
        Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture
        If m_App.m_isStandalone = True Then Return
        Try
            m_dailyProcessing = True
            SyncLock Me
                If m_DailyTimer Is Nothing OrElse m_isrunning = False Then Exit Sub
                ' Started again before the work, so the next run keeps its time even if the work
                ' fails; 86400000 ms is one day.
                m_DailyTimer.Interval = 24 * 60 * 60 * 1000 '1 day
                m_DailyTimer.Start()
            End SyncLock

            Try
                DailyProcessing()
            Catch
            End Try

            Try
                WriteServerState()
            Catch ex As Exception
                BW2Global.Application.log("Daily processing 'WriteServerState' failed: " & ex.Message)
            End Try

            Try
                CleanupServerStatistics()
            Catch ex As Exception
                BW2Global.Application.log("CleanupServerStatistics returns an error: " & ex.Message)
            End Try
        Catch ex As Exception
            BW2Global.Application.logError(ex.Message)
        Finally
            m_dailyProcessing = False
        End Try
    End Sub

    ''' <summary>
    ''' Counts set bits among the low 62 bits of the affinity mask: 0xF gives 4.
    ''' </summary>
    Private Function GetProcessorCount() As Integer
        Dim p As IntPtr = Process.GetCurrentProcess.ProcessorAffinity
        Dim l As Long = p.ToInt64
        Dim cp As Long = 1
        Dim n As Integer = 0
        For x As Integer = 1 To 62
            If (l And cp) = cp Then
                n += 1
            End If
            cp = cp << 1
        Next
        Return n
    End Function

    ''' <summary>
    ''' Writes this machine's performance figures and live tick, drops servers silent for over 3
    ''' minutes, makes sure a master exists, and rebuilds the server list and processor total. All
    ''' readings stay 0 when the counters were never created.
    ''' </summary>
    Private Sub UpdateServerInfo(ByVal sg As Transactions.StorageGroup)
        Dim CPUVal, PE, Disk_Time, Mem_Avail, Mem_Pages, Mem_WP As Single
        Dim CP As Integer
        Try
            If pc_cpu IsNot Nothing Then
                CPUVal = pc_cpu.NextValue
                m_pc_cpu_v = CPUVal
                Try
                    PE = CSng(Process.GetCurrentProcess.TotalProcessorTime.TotalSeconds)
                Catch
                End Try
                Disk_Time = pc_disk.NextValue
                Mem_Avail = pc_mem.NextValue
                Mem_Pages = pc_mem_pg.NextValue
                Try
                    Mem_WP = Process.GetCurrentProcess().PrivateMemorySize64
                Catch
                End Try
                CP = GetProcessorCount()
            End If
            ' Formatted under the invariant culture that both callers' threads set, so the CPU
            ' value reads like 12.5 in the SQL.
            sg.Execute("UPDATE tpelriVexInfos SET ServerInfo_LiveTickDate=getdate()," &
                "ServerInfo_Perf_Total_CPU=" & Format(CPUVal, "0.0") &
                ",ServerInfo_Perf_Total_Memory=" & CLng(Mem_Avail) &
                ",ServerInfo_Perf_Pages_Memory=" & CLng(Mem_Pages) &
                ",ServerInfo_Perf_Total_Disk=" & CLng(Disk_Time) &
                ",ServerInfo_Perf_WP_CPU=" & CLng(PE) &
                ",ServerInfo_Perf_WP_Memory=" & CLng(Mem_WP) &
                ",ServerInfo_Processors=" & CP &
                " WHERE ServerInfo_ServerName=@1", StorageRestriction.Unrestricted, Environment.MachineName.ToLower(System.Globalization.CultureInfo.InvariantCulture))

            sg.Execute("DELETE FROM tpelriVexInfos WHERE ServerInfo_LiveTickDate < dateadd(mi,-3,getdate())")
            ' Up to three attempts: read the master, and if there is none, claim the role with an
            ' UPDATE that only succeeds while no master exists, then read again. A claim that
            ' changes a row is logged.
            For i As Integer = 1 To 3
                Dim dbr As IDataReader
                dbr = sg.GetDataReader("SELECT ServerInfo_ServerName FROM tpelriVexInfos WHERE ServerInfo_IsMaster=1")
                If dbr.Read = True Then
                    m_Master_ServerName = dbr.GetString(0)
                    m_isMaster = String.Equals(m_Master_ServerName, Environment.MachineName, StringComparison.InvariantCultureIgnoreCase)
                    sg.CloseDataReader()
                    Exit For
                Else
                    sg.CloseDataReader()
                    sg.Execute("UPDATE tpelriVexInfos SET ServerInfo_IsMaster=1 WHERE ServerInfo_ServerName=@1 AND NOT EXISTS(SELECT ServerInfo_ServerName FROM tpelriVexInfos WHERE ServerInfo_IsMaster=1)", StorageRestriction.Unrestricted, Environment.MachineName.ToLower(System.Globalization.CultureInfo.InvariantCulture))
                    If sg.AffectedRowCount > 0 Then ServerLog("MASTER changed to: " & Environment.MachineName, ServerLogType.Notification)
                End If
            Next

            Dim dbr2 = sg.GetDataReader("SELECT ServerInfo_ServerName, ServerInfo_Processors FROM tpelriVexInfos")
            Dim ipinfo As String = ""
            Dim totalProcessors As Integer = 0
            Do Until dbr2.Read = False
                If ipinfo <> "" Then
                    ipinfo &= vbNewLine
                End If
                Dim ip As String = CStr(dbr2.GetValue(0))
                ipinfo &= ip
                If String.Equals(m_Master_ServerName, ip, StringComparison.InvariantCultureIgnoreCase) Then
                    ipinfo &= " (Master)"
                End If
                ' Only this machine's entry can get the file-server tag, taken from the portal
                ' item FileServer.IsFileServer.
                If String.Equals(Environment.MachineName, ip, StringComparison.InvariantCultureIgnoreCase) AndAlso CBool(Me.Item("FileServer.IsFileServer")) Then
                    ipinfo &= " (IsFileServer)"
                End If
                totalProcessors += CInt(dbr2.GetValue(1))
            Loop
            sg.CloseDataReader()
            m_ServerInfo = ipinfo
            m_CurrentProcessors = totalProcessors
        Catch exx As Exception 'need to make sure this function does not throw an exception
            BW2Global.Application.logError(exx.Message & vbNewLine & exx.StackTrace)
        End Try
    End Sub

End Class
