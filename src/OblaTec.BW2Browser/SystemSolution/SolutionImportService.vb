' Supports importing solution files into a running portal: it orders and version-checks solution
' headers, lists and ends other sessions, places and removes a maintenance lock, queues a service
' restart and waits until the database answers again. Each method that changes the database builds
' one DBScript inside a transaction that commits on Execute, and puts the server event in the same
' script as its SQL. CreateMaintenanceLock returns the lock GUID that DeleteMaintenanceLock later
' needs. That lock survives session close, so CloseActiveSessions leaves it in place.
Imports System.Threading.Tasks
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.JobEngine
Imports OblaTec.BW2Browser.Tools
Namespace SystemSolution
    Public Class SolutionImportService
        ''' <summary>
        ''' Read-only snapshot of one row from GetActiveSessions. The Friend constructor keeps
        ''' creation inside this assembly.
        ''' </summary>
        Public Class PendingSession
            Public ReadOnly Property SessionGuid As String
            Public ReadOnly Property UserId As Long
            Public ReadOnly Property UserLocation As String
            Public ReadOnly Property LockCount As Integer

            ''' <summary>
            ''' Column names must match the aliases in the opensessions query. Each value comes back
            ''' as Object and is converted implicitly to the property's type.
            ''' </summary>
            Friend Sub New(ByVal t As Table, ByVal i As Integer)
                SessionGuid = t.GetValue(i, "Session_Guid")
                UserId = t.GetValue(i, "Session_User_ID")
                UserLocation = t.GetValue(i, "Session_Computername")
                LockCount = t.GetValue(i, "LockCount")
            End Sub
        End Class

        ''' <summary>
        ''' Ranks a header for import order: the three listed solution GUIDs get 0, 1 and 2 in that
        ''' order, and every other GUID gets 3. A missing header or an empty GUID throws
        ''' ArgumentNullException instead of ranking last.
        ''' </summary>
        Private Shared Function GetSolutionOrder(ByVal header As SolutionFileHeader) As Integer
            If header Is Nothing OrElse String.IsNullOrEmpty(header.SolutionGuid) Then
                Throw New ArgumentNullException("header")
            Else
                Select Case header.SolutionGuid
                    Case "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7"
                        Return 0
                    Case "3042c810-6a0a-4aa6-ac7a-eeee4671df8c"
                        Return 1
                    Case "84b83813-8ebc-402d-b4aa-d9e232c8b588"
                        Return 2
                    Case Else
                        'other solution.
                        Return 3
                End Select
            End If
        End Function

        ''' <summary>
        ''' Reads one header per file name in input order, then sorts the list so the listed
        ''' solutions come before all others.
        ''' </summary>
        Public Function ReadSolutionFileHeaders(ByVal fileNames As IEnumerable(Of String)) As IEnumerable(Of SolutionFileHeader)
            Dim l As New List(Of SolutionFileHeader)
            For Each fn In fileNames
                l.Add(New SolutionFileHeader(fn))
            Next

            ' Ranks lie between 0 and 3, so the subtraction cannot overflow; for example, ranks 3
            ' and 1 give 2, which places x after y. List.Sort is not stable, so files of equal
            ' rank, such as several rank-3 solutions, may not keep their input order.
            l.Sort(
                Function(x, y)
                    Return GetSolutionOrder(x) - GetSolutionOrder(y)
                End Function)

            Return l
        End Function

        ''' <summary>
        ''' Throws only when the solution is already installed and CompareVersions(installed,
        ''' incoming) is positive. A zero result passes, and a solution that is not yet installed is
        ''' not checked at all.
        ''' </summary>
        Public Sub AssertSolutionVersionNewer(ByVal header As SolutionFileHeader, ByVal portal As OblaTec.BW2Browser.Portal)
            If header Is Nothing OrElse String.IsNullOrEmpty(header.SolutionGuid) Then
                Throw New ArgumentNullException("header")
            Else
                If portal.ConfigurationInfo.BusinessSolutionInfos.Exists(header.SolutionGuid) Then
                    Dim bs As BusinessSolutionInfo = portal.ConfigurationInfo.BusinessSolutionInfos(header.SolutionGuid)
                    ' The installed version is taken from the cached item text of the solution
                    ' info.
                    Dim oldVersion = portal.Cache.GetItemText(bs.ID, "[{Stream_Stream0_CurrentVersion}]")
                    If DBImport.CompareVersions(oldVersion, header.SolutionVersion) > 0 Then
                        ' The caption is used as a format string, with the incoming version as {0}
                        ' and the installed version as {1}.
                        Throw New Exception(
                            String.Format(
                                portal.Application.StartItem.GetCaptionByKey("SolutionImportVersionOlder"),
                                header.SolutionVersion,
                                oldVersion))
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns open sessions (Session_End still NULL) of every user other than the current one,
        ''' so the current user's other sessions are excluded as well. LockCount counts only that
        ''' session's locks with SurviveSessionClose = 0.
        ''' </summary>
        Public Function GetActiveSessions(ByVal portal As OblaTec.BW2Browser.Portal) As IEnumerable(Of PendingSession)
            Using s As DBScript = portal.CreateDBScript()
                s.AddSelect(
                    "opensessions", $"SELECT Session_Guid, Session_User_ID, Session_Computername, (SELECT COUNT(*) FROM tbw2ItemsLocks WHERE ItemLock_SurviveSessionClose = 0 AND ItemLock_Session_Guid = Session_Guid) As LockCount FROM tbw2Sessions WHERE Session_End IS NULL AND Session_User_ID <> {portal.User.ID}")
                Dim t = s.Execute().GetTable("opensessions")
                Dim l As New List(Of PendingSession)

                For index = 0 To t.RowCount - 1
                    l.Add(New PendingSession(t, index))
                Next

                Return l
            End Using
        End Function

        ''' <summary>
        ''' Ends every other session in one transaction. It posts an immediate-shutdown event,
        ''' removes the other sessions' non-surviving locks and license leases, and stamps
        ''' Session_End on every open session except this one. Unlike GetActiveSessions, the filters
        ''' work by session, so the current user's other sessions are closed too.
        ''' </summary>
        Public Sub CloseActiveSessions(ByVal portal As OblaTec.BW2Browser.Portal)
            Using s As DBScript = portal.CreateDBScript()
                s.AddBeginTransaction()
                s.AddCommitAllTransactionsOnExecute()
                Dim configurationItemID As Long = portal.GetItemIDbyGUID(portal.GUID)
                portal.PostServerEvent(s, BW2Global.ServerEventEnum.ImmediateShutdownEvent, Long.MaxValue, Long.MaxValue, configurationItemID, Long.MaxValue, "Solution upgrade", "")
                ' Locks with SurviveSessionClose = 1, such as the maintenance lock, are kept.
                s.AddSQL($"DELETE FROM tbw2ItemsLocks WHERE ItemLock_SurviveSessionClose = 0 AND ItemLock_Session_Guid <> {CDBStr(portal.SessionGuid)}")
                s.AddSQL($"DELETE FROM tbw2LicensesLeases WHERE LicenseLease_Session_Guid <> {CDBStr(portal.SessionGuid)}")
                s.AddSQL($"UPDATE tbw2Sessions SET Session_End=getdate() WHERE Session_End IS NULL AND Session_ID <> {portal.SessionID}")
                s.Execute()
            End Using
        End Sub

        ''' <summary>
        ''' Creates a lock with a fresh GUID on the portal info item and posts a shutting-down
        ''' event. The returned GUID is the value DeleteMaintenanceLock needs to remove this lock.
        ''' </summary>
        Public Function CreateMaintenanceLock(ByVal portal As OblaTec.BW2Browser.Portal) As String
            Dim lockInstance = Guid.NewGuid().ToString()

            Using s As DBScript = portal.CreateDBScript()
                s.AddBeginTransaction()
                s.AddCommitAllTransactionsOnExecute()
                Dim configurationItemID As Long = portal.GetItemIDbyGUID(portal.GUID)
                s.AddSelect("portalinfo", "SELECT PortalInfo_ID, PortalInfo_BOID FROM tbw2PortalInfo")
                ' The doubled braces in the interpolated string become single ones, producing
                ' [{ResultSet.portalinfo.PortalInfo_ID}], which refers to the portalinfo select
                ' added just before in the same script. SurviveSessionClose is 1, so
                ' CloseActiveSessions does not delete this lock.
                s.AddSQL($"INSERT INTO tbw2ItemsLocks (ItemLock_InstanceGuid, ItemLock_Item_ID, ItemLock_Item_BOID, ItemLock_Session_Guid, ItemLock_SurviveSessionClose ) VALUES ('{lockInstance}', [{{ResultSet.portalinfo.PortalInfo_ID}}], [{{ResultSet.portalinfo.PortalInfo_BOID}}], {CDBStr(portal.SessionGuid)}, 1)")
                portal.PostServerEvent(s, BW2Global.ServerEventEnum.ShuttingDownEvent, Long.MaxValue, Long.MaxValue, configurationItemID, Long.MaxValue, "Solution upgrade", "")
                s.Execute()
            End Using

            Return lockInstance
        End Function

        ''' <summary>
        ''' Does nothing for a null or empty GUID, so it can be called even when no lock was
        ''' created. Otherwise it deletes that lock, stamps the recovery date on the portal info row
        ''' and posts an up-and-running event.
        ''' </summary>
        Public Sub DeleteMaintenanceLock(ByVal portal As OblaTec.BW2Browser.Portal,
                                         ByVal lockInstanceGuid As String)
            If Not String.IsNullOrEmpty(lockInstanceGuid) Then
                Using s As DBScript = portal.CreateDBScript()
                    s.AddBeginTransaction()
                    s.AddCommitAllTransactionsOnExecute()
                    Dim configurationItemID As Long = portal.GetItemIDbyGUID(portal.GUID)
                    s.AddSQL($"DELETE FROM tbw2ItemsLocks WHERE ItemLock_InstanceGuid = {CDBStr(lockInstanceGuid)}")
                    s.AddSQL($"UPDATE tbw2PortalInfo SET PortalInfo_LastRecoveryDate = GETDATE()")
                    portal.PostServerEvent(s, BW2Global.ServerEventEnum.UpAndRunningEvent, Long.MaxValue, Long.MaxValue, configurationItemID, Long.MaxValue, "Solution upgrade done", "")
                    s.Execute()
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Queues a RestartService job under a new GUID with no parameters. It only queues the job;
        ''' WaitForServerRestartAsync does the waiting.
        ''' </summary>
        Public Sub AddRestartServiceJob(ByVal portal As OblaTec.BW2Browser.Portal)
            Using s As DBScript = portal.CreateDBScript()
                s.AddBeginTransaction()
                s.AddCommitAllTransactionsOnExecute()
                JobEngine.JobEngine.AddJobToDBScript(s, "RestartService", Guid.NewGuid().ToString(), New Specialized.NameValueCollection(), 0, "")
                s.Execute()
            End Using
        End Sub

        ''' <summary>
        ''' Posts a shutting-down event with automatic cache update turned off, waits 5 seconds,
        ''' then polls until the database answers. The 5-second delay runs before ct is first
        ''' checked.
        ''' </summary>
        Public Async Function WaitForServerRestartAsync(ByVal portal As OblaTec.BW2Browser.Portal, ByVal ct As Threading.CancellationToken) As Task(Of Boolean)
            Dim configurationItemID As Long = portal.GetItemIDbyGUID(portal.GUID)
            Using s = portal.CreateDBScript()
                s.AutomaticCacheUpdate = False
                s.AddBeginTransaction()
                portal.PostServerEvent(s, BW2Global.ServerEventEnum.ShuttingDownEvent, Long.MaxValue, Long.MaxValue, configurationItemID, Long.MaxValue, "Solution upgrade done", "")
                s.AddCommitAllTransactionsOnExecute()
                s.Execute()
            End Using

            Await Task.Delay(5000)
            Return Await WaitForServerRestart(portal, ct)
        End Function

        ''' <summary>
        ''' Loops until a trivial SELECT succeeds, which returns True, or ct is cancelled, which
        ''' returns False. Any exception, including the 1000 timeout running out, is swallowed and
        ''' retried after one second. A cancellation during that delay is noticed on the next pass.
        ''' </summary>
        Private Async Function WaitForServerRestart(ByVal portal As OblaTec.BW2Browser.Portal, ByVal ct As Threading.CancellationToken) As Task(Of Boolean)
            Do While True
                If ct.IsCancellationRequested Then
                    Exit Do
                End If

                Try
                    Using s As DBScript = portal.CreateDBScript()
                        s.Timeout = 1000
                        s.AutomaticCacheUpdate = False
                        ' Whether a row comes back does not matter; only the absence of an
                        ' exception counts as the server being up.
                        s.AddSelectFirstOf("isalive", "SELECT TOP 1 Item_ID FROM tbw2Items")
                        s.Execute()
                    End Using
                    Return True
                Catch ex As Exception
                    'ignore.
                End Try

                Await Task.Delay(1000)
            Loop

            Return False
        End Function
    End Class
End Namespace
