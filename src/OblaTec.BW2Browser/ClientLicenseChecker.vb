' Tracks the client side of module licensing: a singleton built from a serialized LicenseInfo
' keeps reference-counted leases per module. It asks the license server for a lease the first time
' an object of a mapped module is used, and a one-shot timer hands leases back once they have been
' unused long enough. It also derives a database quota state from the SQL Server size report,
' works out when the portal locks after expiry, and builds warning texts for expiry, quota, web
' users and campaign targets. Initialize must run before Instance is read, and DisposeInstance
' stops the timer.
Imports System.Collections.Generic
Imports System.IO
Imports System.Threading
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Global
Imports Nortavex

''' <summary>
''' Holder for one cached value: the key is fixed at construction, while the value and expiry date
''' can be changed freely. Nothing here checks the expiry date; anything that uses it must compare
''' it itself.
''' </summary>
Public Class CommonTableCacheInfo

    Public Sub New(ByVal key As String)
        m_key = key
    End Sub

    Public ReadOnly Property Key() As String
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return m_key
        End Get
    End Property

    Private m_value As Object
    Public Property Value() As Object
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return m_value
        End Get
        <System.Diagnostics.DebuggerStepThrough()> Set(ByVal value As Object)
            m_value = value
        End Set
    End Property

    Public Property ExpireDate() As Date
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return m_expDate
        End Get
        <System.Diagnostics.DebuggerStepThrough()> Set(ByVal value As Date)
            m_expDate = value
        End Set
    End Property

    Dim m_key As String
    Dim m_expDate As Date

End Class

'''<summary>
'''Basic caching optimizer
'''</summary>
<System.Diagnostics.DebuggerStepThrough()>
Public MustInherit Class CacheBasedOptimizer

    <System.Diagnostics.DebuggerStepThrough()>
    Public Sub Init(ByVal portal As Portal)
        ' Assigning these WithEvents fields attaches m_app_CacheChanged. OnInit runs last so
        ' overrides can already use Portal.
        m_portal = portal
        m_app = portal.Application
        OnInit()
    End Sub

    Protected Overridable Sub OnInit()
    End Sub

    Private WithEvents m_app As Application
    Private WithEvents m_portal As Portal

    ''' <summary>
    ''' Routes each cache event to the matching override using the Delete flag. An ArgumentException
    ''' whose message starts with "item not found" is ignored on the change path, and the outer
    ''' Catch stops any other exception from reaching the code that raised the event.
    ''' </summary>
    Private Sub m_app_CacheChanged(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo, ByVal [Delete] As Boolean) Handles m_app.CacheChanged
        Try
            If Not [Delete] Then
                Try
                    OnCacheItemChanged(ItemID, boi)
                Catch aexc As ArgumentException When aexc.Message.StartsWith("item not found")
                End Try
            Else
                OnCacheItemRemoved(ItemID, boi)
            End If
        Catch
        End Try
    End Sub

    Protected MustOverride Sub OnCacheItemChanged(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)

    Protected MustOverride Sub OnCacheItemRemoved(ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)

    Protected ReadOnly Property Portal() As Portal
        <System.Diagnostics.DebuggerStepThrough()> Get
            Return m_portal
        End Get
    End Property

End Class

''' <summary>
''' Module ids as they appear in the license. NumberOfWebUsers and NumberOfCampaignTargets are
''' looked up through GetMaxModuleCalsByModule by the threshold warnings further down.
''' </summary>
Public Class LicenseModuleNumbers

    '''<summary>Controls number of companies; does not control number of users</summary>
    Public Const NumberOfCompanies As Integer = 33

    '''<summary>Controls access to Business Intelligence for Fixed Asset Accounting</summary>
    Public Const FixedAssetAccounting As Integer = 42

    '''<summary>Controls the total number of web users</summary>
    Public Const NumberOfWebUsers As Integer = 44

    '''<summary>Controls the total number of campaign targets</summary>
    Public Const NumberOfCampaignTargets As Integer = 45

End Class

''' <summary>
''' License failure that can carry the id of the module involved. The message-only constructor
''' stores -1, and the parameterless one leaves the id at 0.
''' </summary>
Public Class LicenseException
    Inherits ApplicationException

    Private m_moduleId As Integer

    Public Sub New()
    End Sub

    Public Sub New(ByVal s As String)
        MyClass.New(s, -1)
    End Sub

    Public Sub New(ByVal s As String, aModuleId As Integer)
        MyBase.New(s)
        m_moduleId = aModuleId
    End Sub

    Public ReadOnly Property ModuleId As Integer
        Get
            Return m_moduleId
        End Get
    End Property

    ''' <summary>
    ''' The name is resolved by the singleton from the stored module id, so Initialize must already
    ''' have run. An id of -1 or a failed lookup yields an empty string.
    ''' </summary>
    Public Function GetModuleName(ByVal p As Portal) As String
        Return ClientLicenseChecker.Instance.GetModuleName(m_moduleId)
    End Function

End Class

''' <summary>
''' Singleton that owns the license data, the module lease table and the release timer. All changes
''' to callLeases happen under SyncLock Me, so lease, release and timer calls from different threads
''' do not interleave.
''' </summary>
Public NotInheritable Class ClientLicenseChecker
    Implements IDisposable

    Private Shared m_instance As ClientLicenseChecker
    Private disposed As Boolean = False

    'empty module id used for those BO-s which cannot be mapped to any module but may defined licensing functionality themselves
    Private Const BaseModuleId As Integer = 0
    'server grants leases in a minimal time period, hence we need to leave the leased module active at least for some time
    Private Const ReleaseDelayInSeconds As Integer = 120
    'how often do we check if modules can be actually released
    Private Const ReleaseTimePeriodInMilliseconds As Integer = 60000
    'how long do we allow overdue license (no module can be used) before we lock the portal and disallow anybody to log in
    Private Const GraceDaysUntilPortalIsLocked As Integer = 20

    ''' <summary>
    ''' Builds a new instance from the serialized license under a type-wide lock. The license is
    ''' read from br inside the constructor, so the reader must be positioned at the start of the
    ''' license data.
    ''' </summary>
    Shared Sub Initialize(ByVal br As BinaryReader)
        SyncLock GetType(ClientLicenseChecker)
            m_instance = New ClientLicenseChecker(br)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Throws rather than returning Nothing. Callers therefore fail fast both before Initialize and
    ''' after DisposeInstance, because the disposed instance stays in m_instance.
    ''' </summary>
    Shared ReadOnly Property Instance() As ClientLicenseChecker
        Get
            If m_instance Is Nothing Then
                Throw New InvalidOperationException("Client License Checker has not been initialized yet")
            End If
            If m_instance.disposed Then
                Throw New InvalidOperationException("Client License Checker has been disposed")
            End If
            Return m_instance
        End Get
    End Property

    Shared Sub DisposeInstance()
        If m_instance IsNot Nothing Then
            m_instance.Dispose()
        End If
    End Sub

    Private Sub New(ByVal br As BinaryReader)
        ' The license must be deserialized first, because UpdateDatabaseQuotaState reads
        ' DatabaseQuota from it and may query the database size.
        licInfo = New LicenseInfo
        licInfo.Deserialize(br)
        UpdateDatabaseQuotaState()
        callLeases = New Dictionary(Of Integer, CallLease)
        'create default lease for the base module and keep it always active
        callLeases.Add(BaseModuleId, New CallLease(BaseModuleId, 10000))
        ' One-shot timer: it first fires after 60 s, and ReleaseModulesOnTimer re-arms it only
        ' after each run finishes, so two ticks never overlap.
        tmrThreadingTimer = New Threading.Timer(AddressOf ReleaseModulesOnTimer, Nothing, ReleaseTimePeriodInMilliseconds, Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Per-module lease record. referenceCounter counts the holders. releaseTime is set when the
    ''' count reaches zero and marks when the module became unused. Nothing means the lease is in
    ''' use.
    ''' </summary>
    Private Class CallLease
        Public Sub New(id As Integer, counter As Integer)
            moduleId = id
            referenceCounter = counter
            releaseTime = New Nullable(Of DateTime)
        End Sub

        Public Sub New(id As Integer)
            Me.New(id, 1)
        End Sub
        Public moduleId As Integer
        Public referenceCounter As Integer
        Public releaseTime As Nullable(Of DateTime)
    End Class

    ''' <summary>
    ''' Resolved from the container only when the first warning text is needed. Lazy's default mode
    ''' resolves it once even if several threads ask at the same time.
    ''' </summary>
    Private ReadOnly translationService As New Lazy(Of ITranslationService)(Function()
                                                                                Return Nortavex.ContainerFactory.GetItem(Of ITranslationService)()
                                                                            End Function)

    'cache currently leased modules to make multiple objects belonging to the same module as efficient as possible
    'we always keep the base module active
    Private callLeases As Dictionary(Of Integer, CallLease)
    ''' <summary>
    ''' Kept in a field so Dispose can stop it, and so the timer callback can test for Nothing
    ''' before re-arming.
    ''' </summary>
    Dim tmrThreadingTimer As Threading.Timer
    Protected m_dbQuotaState As DatabaseQuotaLicenseState
    Private m_dbSize As Double


    ''' <summary>
    ''' Safe to call more than once: the disposed flag makes later calls do nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not disposed Then
            If tmrThreadingTimer IsNot Nothing Then
                ' The timer is stopped before it is disposed, so no further tick is queued. The
                ' field is then cleared so a callback already running sees Nothing and does not
                ' re-arm.
                tmrThreadingTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                tmrThreadingTimer.Dispose()
                tmrThreadingTimer = Nothing
            End If
            disposed = True
        End If
    End Sub

    Private ReadOnly licInfo As LicenseInfo

    '''<summary>These are primarily utility functions to present license state to the client and ui
    ''' we should never check business object IDs here to present special clauses</summary>
    Public ReadOnly Property LicenseInfo() As LicenseInfo
        Get
            Return licInfo
        End Get
    End Property

    Public ReadOnly Property DatabaseQuotaState() As DatabaseQuotaLicenseState
        Get
            Return m_dbQuotaState
        End Get
    End Property

    '''<summary>Checks company module thresholds and BO-specific licensing logic</summary>
    Public Function CanSaveObject(ByVal boid As Long) As Boolean
        ' API users can always save, whatever the license or quota state.
        If Portal.CurrentInstance.User.IsAPIUser Then
            Return True
        End If

        ' Saving needs a Valid or InGracePeriod licence and a database quota state other than
        ' Invalid. API users bypass every check.
        Return (licInfo.State = LicenseState.Valid OrElse licInfo.State = LicenseState.InGracePeriod) AndAlso (DatabaseQuotaState = DatabaseQuotaLicenseState.Disabled _
                                                                                                             OrElse DatabaseQuotaState = DatabaseQuotaLicenseState.InGracePeriod OrElse DatabaseQuotaState = DatabaseQuotaLicenseState.Valid)
    End Function

    '''<summary>Makes sure there is an active lease for the given object</summary>
    Public Sub LeaseObject(ByVal boid As Long)
        LeaseObject(boid, False)
    End Sub

    ''' <summary>
    ''' With autorelease, a newly granted lease starts with a count of zero and a release time of
    ''' now. The timer then hands it back after the normal delay without any ReleaseObject call. An
    ''' existing lease is left unchanged in that case.
    ''' </summary>
    Public Sub LeaseObject(ByVal boid As Long, autorelease As Boolean)
        If Portal.CurrentInstance.User.IsAPIUser Then
            Exit Sub
        End If

        ' Objects with no entry in the mapping belong to no leased module and need nothing here.
        If licInfo.ObjectToModuleMapping.ContainsKey(boid) Then 'has an actual server stored lease
            Dim moduleId As Integer = licInfo.ObjectToModuleMapping(boid)
            SyncLock Me
                Dim lease As CallLease
                If Not callLeases.ContainsKey(moduleId) Then
                    ' The server call is made while the lock is held, so concurrent callers for
                    ' any module wait. A module is requested only when no local lease exists,
                    ' whether active or pending release.
                    Dim leaseStatus = SendLeaseServerRequest(moduleId)
                    If leaseStatus = LicenseLeaseStatus.Granted OrElse leaseStatus = LicenseLeaseStatus.AlreadyLeased Then
                        lease = New CallLease(moduleId)
                        If autorelease Then
                            lease.referenceCounter = 0
                            lease.releaseTime = DateTime.Now
                        End If
                        callLeases.Add(moduleId, lease)
                    Else
                        ' Any other status is turned into a LicenseException carrying the module
                        ' id, and no local lease is added, so the next call asks the server again.
                        Throw New LicenseException($"Server responded with {[Enum].GetName(GetType(LicenseLeaseStatus), leaseStatus)} to lease request for module {moduleId}", moduleId)
                    End If
                ElseIf autorelease = False Then
                    ' Reusing an existing lease cancels a pending release: the count goes up and
                    ' the release time is cleared, so the timer skips it.
                    lease = callLeases(moduleId)
                    lease.referenceCounter += 1
                    lease.releaseTime = Nothing
                End If
            End SyncLock
        End If
    End Sub

    '''<summary>Releases the lease for the given object</summary>
    Public Sub ReleaseObject(ByVal boid As Long)
        If Portal.CurrentInstance.User.IsAPIUser Then
            Exit Sub
        End If
        If licInfo.ObjectToModuleMapping.ContainsKey(boid) Then 'has an actual server stored lease
            Dim moduleId As Integer = licInfo.ObjectToModuleMapping(boid)
            SyncLock Me
                ' The assert flags an unbalanced call in debug builds. In other builds a missing
                ' lease is simply skipped.
                Debug.Assert(callLeases.ContainsKey(moduleId))
                If callLeases.ContainsKey(moduleId) Then
                    Dim lease = callLeases(moduleId)
                    lease.referenceCounter -= 1
                    If lease.referenceCounter = 0 Then
                        lease.releaseTime = DateTime.Now
                    End If
                End If
            End SyncLock
        End If
    End Sub

    '''<summary> All leases not part of the given collection are immediately released</summary>
    Public Sub KeepLeasesForObjects(ByVal boids As IEnumerable(Of Long))
        If boids Is Nothing Then
            Exit Sub
        End If
        Dim objModules As New HashSet(Of Integer)
        objModules.Add(BaseModuleId)
        For Each boid In boids
            Dim moduleId As Integer = GetModuleByBusinessObject(boid)
            If moduleId > 0 Then
                objModules.Add(moduleId)
            End If
        Next
        SyncLock Me
            For Each lease As CallLease In callLeases.Values
                'only active leases are considered; pending releases keep their release time
                If lease.referenceCounter > 0 OrElse Not lease.releaseTime.HasValue Then
                    If Not objModules.Contains(lease.moduleId) Then
                        'release as soon as possible
                        lease.referenceCounter = 0
                        ' Setting the time to now still waits for the normal delay unless
                        ' ReleaseModules is called with force.
                        lease.releaseTime = DateTime.Now
                    End If
                End If
            Next
        End SyncLock
    End Sub

    '''<summary> Releases the modules which have been leased for specified period of time or forcefully if requested</summary>
    Public Sub ReleaseModules(ByVal force As Boolean, ByVal throwOnError As Boolean)
        ' Without force the cutoff is 120 s in the past. For example, a lease whose count reached
        ' zero at time T is picked up on the first tick after T+120 s. With the 60 s timer period,
        ' that is between 120 and 180 s after T.
        Dim d As DateTime = DateTime.Now
        If Not force Then
            d = d.AddSeconds(-ReleaseDelayInSeconds)
        End If
        SyncLock Me
            'collect all modules which are to be released according to the given criterius
            Dim moduleIds As List(Of Integer) = Nothing
            For Each lease As CallLease In callLeases.Values
                'we skip base module
                If lease.referenceCounter = 0 AndAlso lease.releaseTime < d Then
                    If moduleIds Is Nothing Then
                        moduleIds = New List(Of Integer)()
                    End If
                    moduleIds.Add(lease.moduleId)
                End If
            Next
            ' Returning here avoids a server call when nothing is due.
            If moduleIds Is Nothing Then
                Return
            End If

            ' The server call is made while the lock is held, so no lease can be taken or dropped
            ' between collecting the ids and applying the results.
            Dim releaseStatuses = SendReleaseServerRequest(moduleIds.ToArray())
            Dim err As String = String.Empty
            For i As Integer = 0 To moduleIds.Count - 1
                ' Statuses line up with moduleIds by index. AlreadyReleased also drops the local
                ' lease because the server holds nothing to release. Other statuses keep the lease so
                ' the next tick retries it.
                If releaseStatuses(i) = LicenseLeaseStatus.Released OrElse releaseStatuses(i) = LicenseLeaseStatus.AlreadyReleased Then
                    callLeases.Remove(moduleIds(i))
                Else
                    err &= [Enum].GetName(GetType(LicenseLeaseStatus), releaseStatuses(i)) & " " & moduleIds(i) & ";"
                End If
            Next
            If err <> String.Empty Then
                err = "Server responded with error(s) to release request for module(s): " & err
                If throwOnError Then
                    Throw New LicenseException(err) 'we throw only after all successfull altered leases are removed
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. It never throws errors on to the caller; failures are only
    ''' traced. The Finally block re-arms the one-shot timer even after a failure, so releases are
    ''' retried a minute later.
    ''' </summary>
    Private Sub ReleaseModulesOnTimer(ByVal stateInfo As Object)
        Try
            ReleaseModules(False, False)
        Catch ex As Exception
            Trace.WriteLine("Failed to communicate releasing of license modules to the server: " & ex.Message)
        Finally
            Try
                If tmrThreadingTimer IsNot Nothing Then
                    tmrThreadingTimer.Change(ReleaseTimePeriodInMilliseconds, Threading.Timeout.Infinite)
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

    '''<summary>Returns the module identifier which can be linked with a given company module and license for it</summary>
    Public Function GetModuleByBusinessObject(ByVal businessObjectId As Long) As Integer
        ' Returns -1 for objects with no module. Callers treat a negative value as "no module".
        If licInfo.ObjectToModuleMapping.ContainsKey(businessObjectId) Then
            Return licInfo.ObjectToModuleMapping(businessObjectId)
        End If
        Return -1
    End Function

    ''' <summary>
    ''' The purchased counts are fetched from the server only while the dictionary is empty. The
    ''' request is given this LicenseInfo, and the dictionary is read from it afterwards. If the
    ''' server supplies no entries, every call queries again.
    ''' </summary>
    Public Function GetMaxModuleCals() As System.Collections.Generic.Dictionary(Of Integer, Integer)
        If licInfo.PurchasedModuleCals.Count = 0 Then
            SendLicenseQueryServerRequest()
        End If
        Return licInfo.PurchasedModuleCals
    End Function

    Public Function GetMaxModuleCalsByModule(ByVal moduleId As Integer) As Integer
        ' Calls GetMaxModuleCals twice, so an empty dictionary can lead to two server queries. A
        ' module with no entry counts as 0 licenses.
        If GetMaxModuleCals.ContainsKey(moduleId) Then
            Return GetMaxModuleCals()(moduleId)
        Else
            Return 0
        End If
    End Function

    Public Function GetMaxModuleCalsByBusinessObject(ByVal businessObjectId As Long) As Integer
        Dim moduleId As Integer = GetModuleByBusinessObject(businessObjectId)
        ' Objects with no module (-1) are treated as unlimited and return Integer.MaxValue. A
        ' module missing from the purchased counts returns 0.
        If moduleId >= 0 Then
            Return GetMaxModuleCalsByModule(moduleId)
        End If
        Return Integer.MaxValue
    End Function

    Public Function GetModuleName(ByVal moduleId As Integer) As String
        Dim cname As String = String.Empty
        ' Negative ids skip the lookup, and any failure in the cache lookup also gives an empty
        ' string, so this never throws.
        If moduleId >= 0 Then
            Try
                cname = Portal.CurrentInstance.Cache("f7623a22-f2e2-4c09-88c3-c428cf13858e", moduleId.ToString, "[{LicenseModule_Number}]", "Medium", String.Empty)
            Catch
                cname = String.Empty
            End Try
        End If
        Return cname
    End Function

    Public Function UploadLicense(ByVal licXml As String) As LicenseState
        Return SendUploadLicenseRequest(licXml)
    End Function

#Region " Server interaction helpers "

    Private Function SendLeaseServerRequest(ByVal moduleId As Integer) As LicenseLeaseStatus
        ' Each request is a separate message sent for the current portal. The returned status is
        ' converted to LicenseLeaseStatus.
        Dim client As New Messages.LicenseLeaseMessage(Portal.CurrentInstance, moduleId)
        Try
            client.Request()
            Return CType(client.leaseStatus, LicenseLeaseStatus)
        Catch ex As BW2Global.SessionException
            Throw
        Catch ex As BW2Global.PelriVexException
            Throw New LicenseException(ex.Message)
        End Try
    End Function

    Private Function SendReleaseServerRequest(ByVal moduleIds As Integer()) As LicenseLeaseStatus()
        Dim client As New Messages.LicenseReleaseMessage(Portal.CurrentInstance, moduleIds)
        ' The result array always matches the number of requested ids. If the server returns fewer
        ' statuses, the remaining entries keep the enum's zero value. Any extra statuses are
        ' ignored.
        Dim res(moduleIds.Length - 1) As LicenseLeaseStatus
        Try
            client.Request()
            For i As Integer = 0 To Math.Min(moduleIds.Length, client.leaseStatuses.Length) - 1
                res(i) = CType(client.leaseStatuses(i), LicenseLeaseStatus)
            Next
        Catch e As BW2Global.PelriVexException
            Throw New LicenseException(e.Message)
        End Try
        Return res
    End Function

    Private Sub SendLicenseQueryServerRequest()
        Dim client As New Messages.LicenseQueryInfoMessage(Portal.CurrentInstance)
        client.licInfo = LicenseInfo
        Try
            client.Request()
        Catch e As BW2Global.PelriVexException
            Throw New LicenseException(e.Message)
        End Try
    End Sub

    Private Function SendUploadLicenseRequest(ByVal licXml As String) As LicenseState
        Dim client As New Messages.LicenseUploadMessage(Portal.CurrentInstance)
        client.licXml = licXml
        ' Stays at 0 only if the response is never read. A failed request throws a
        ' LicenseException instead.
        Dim licState As LicenseState = 0
        Try
            client.Request()
            licState = CType(client.licState, LicenseState)
        Catch e As BW2Global.PelriVexException
            Throw New LicenseException(e.Message)
        End Try
        Return licState
    End Function

    Private Sub SendRemoveLicenseRequest()
        Dim client As New Messages.LicenseRemoveMessage(Portal.CurrentInstance)
        Try
            client.Request()
        Catch e As BW2Global.PelriVexException
            Throw New LicenseException(e.Message)
        End Try
    End Sub


    Public Sub UpdateDatabaseQuotaState()
        ' A quota of zero or less means no size limit. The database size is converted from
        ' kilobytes to megabytes and compared against quota and grace quota. With quota 1000 and
        ' grace 200: a size of 999 is Valid, 1000 to 1199 is InGracePeriod, and 1200 or more
        ' is Invalid.
        If licInfo.DatabaseQuota > 0 Then
            m_dbSize = 0
            Try
                ' sp_spaceused is the SQL Server procedure that reports database size. The size
                ' text is converted to kilobytes and then divided by 1024 to get megabytes, so the
                ' comparisons below use megabytes.
                Dim table = Portal.CurrentInstance.GetTableNoCacheUpdate("Exec sp_spaceused")
                Dim strRes As String = table.GetValue(0, "database_size")
                m_dbSize = DBTools.ConvertSpaceUsedToKb(strRes) / 1024
            Catch ex As Exception
                Portal.CurrentInstance.Trace.Log("Failed to retrieve total db size: " & ex.Message, Me)
                ' The error is rethrown after logging. During construction this makes Initialize
                ' fail and leaves the previous instance in place.
                Throw
            End Try
            If licInfo.DatabaseQuota > m_dbSize Then
                m_dbQuotaState = DatabaseQuotaLicenseState.Valid
            ElseIf licInfo.DatabaseQuota + licInfo.DatabaseGraceQuota > m_dbSize Then
                m_dbQuotaState = DatabaseQuotaLicenseState.InGracePeriod
            Else
                m_dbQuotaState = DatabaseQuotaLicenseState.Invalid
            End If
        Else
            m_dbQuotaState = DatabaseQuotaLicenseState.Disabled
        End If
    End Sub

#End Region

#Region "Portal lock control"

    ''' <summary>
    ''' Uses the local clock of this process. All expiry and lock checks depend on it.
    ''' </summary>
    Private ReadOnly Property ServerTime As DateTime
        Get
            Return DateTime.Now
        End Get
    End Property

    Public Function IsLoginToPortalAvailable() As Boolean
        ' Login is refused only once the licence is InvalidPeriod and the lock date has passed. Valid
        ' and grace-period licences always allow it.
        If licInfo.State = LicenseState.InvalidPeriod AndAlso TimeForLicenseRenewalIsExpired() Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing for a valid license with more than 20 days left.
    ''' </summary>
    Public Function GetLicenseWarning() As String
        Dim msg As String = Nothing
        Select Case licInfo.State
            Case BW2Global.LicenseState.Valid
                ' The license runs through the whole ValidTo day, so time is counted to midnight
                ' after it. TimeSpan.Days truncates: 20 days and 23 hours left gives 20 and shows
                ' the warning, while 21 days and 1 hour gives 21 and does not.
                Dim currentDateTime As DateTime = licInfo.ValidTo.Date.AddDays(1)
                Dim timeLeft As Integer = New TimeSpan(currentDateTime.Ticks - ServerTime.Ticks).Days
                If timeLeft <= GraceDaysUntilPortalIsLocked Then
                    'show warning
                    msg = translationService.Value.GetTranslationByKey("LicenseWillExpireInDays")
                    msg = String.Format(msg, timeLeft, currentDateTime.ToString("d"))
                End If
            Case BW2Global.LicenseState.InGracePeriod
                ' The grace period ends GracePeriodDays after the midnight following ValidTo. For
                ' example, with 30 grace days it ends 31 days after ValidTo's date.
                Dim currentDateTime As DateTime = licInfo.ValidTo.Date.AddDays(1).Date.AddDays(licInfo.GracePeriodDays)
                Dim timeLeft As Integer = New TimeSpan(currentDateTime.Ticks - ServerTime.Ticks).Days
                msg = translationService.Value.GetTranslationByKey("LicenseExpiredWaitingPeriod")
                msg = String.Format(msg, timeLeft)
            Case BW2Global.LicenseState.InvalidPeriod
                If TimeForLicenseRenewalIsExpired() Then
                    msg = translationService.Value.GetTranslationByKey("TimeForLicenseRenewalIsExpiredExceptionMessage")
                Else
                    msg = translationService.Value.GetTranslationByKey("LicenseOutOfPeriod")
                    ' Before the lock date, the message tells the user when the portal will lock.
                    msg = String.Format(msg, PortalLockDate.ToString("d"))
                End If
            Case Else
                msg = translationService.Value.GetTranslationByKey("InvalidLicense")
        End Select
        Return msg
    End Function

    Public Function TimeForLicenseRenewalIsExpired() As Boolean
        Return ServerTime > PortalLockDate()
    End Function

    ''' <summary>
    ''' The lock comes 20 days after the grace period ends. For example, with 30 grace days the
    ''' portal locks at midnight 51 days after ValidTo's date, and TimeForLicenseRenewalIsExpired
    ''' becomes true only after that moment.
    ''' </summary>
    Public Function PortalLockDate() As Date
        Return licInfo.ValidTo.Date.AddDays(1 + licInfo.GracePeriodDays + GraceDaysUntilPortalIsLocked)
    End Function

#End Region

#Region " Component limits "

    ''' <summary>
    ''' Uses the state and size from the last UpdateDatabaseQuotaState call; it does not query the
    ''' database again.
    ''' </summary>
    Public Function GetLicenseDbQuotaWarning(ByVal bi As BusinessItem) As String
        Dim msg As String = Nothing
        Select Case DatabaseQuotaState
            Case DatabaseQuotaLicenseState.Valid
                ' Valid state warns above 95% usage: with quota 1000, a size of 960 warns.
                ' Disabled (no quota in the licence) returns Nothing.
                If licInfo.DatabaseQuota > 0 AndAlso m_dbSize / licInfo.DatabaseQuota > 0.95 Then
                    msg = bi.GetCaptionByKey("LicenseDbQuotaWillExpireInMbs")
                    msg = String.Format(msg, licInfo.DatabaseQuota, m_dbSize)
                End If
            Case DatabaseQuotaLicenseState.InGracePeriod
                msg = bi.GetCaptionByKey("LicenseDbQuotaExpiredWaitingPeriod")
                ' Grace-period text gets the quota, the hard limit (quota plus grace quota) and
                ' the current size. For example, 1000, 1200 and 1100 for a 1100 MB database.
                msg = String.Format(msg, licInfo.DatabaseQuota, licInfo.DatabaseQuota + licInfo.DatabaseGraceQuota, m_dbSize)
            Case DatabaseQuotaLicenseState.Invalid
                msg = bi.GetCaptionByKey("LicenseDbQuotaExpired")
                msg = String.Format(msg, licInfo.DatabaseQuota, m_dbSize)
            Case DatabaseQuotaLicenseState.Disabled
            Case Else
                msg = bi.GetCaptionByKey("InvalidLicense")
        End Select
        Return msg
    End Function

    Public Function GetLicenseWebUserThresholdWarning(ByVal bi As BusinessItem) As String
        ' A module missing from the license gives 0 and an unlimited one Integer.MaxValue. Both
        ' disable the warning.
        Dim nMaxWebUsers As Integer = GetMaxModuleCalsByModule(LicenseModuleNumbers.NumberOfWebUsers)
        If nMaxWebUsers = 0 OrElse nMaxWebUsers = Integer.MaxValue Then
            Return Nothing
        End If
        ' Counts active authentication principals whose user row has the business object id looked
        ' up from the given GUID.
        Dim sql As String = "SELECT COUNT(1) 
	  FROM tbw2AuthPrincipals
	  JOIN tbw2Users ON User_Code = AuthPrincipal_Name
	  WHERE User_Boid = " & CStr(bi.Portal.GetItemIDbyGUID("c224403a-909d-48b1-8367-3f50004e7c0c")) & " AND AuthPrincipal_Active = 1 "
        Dim actualWebUsers As Integer = CInt(bi.Portal.GetSQLValue(sql))
        ' Reaching the limit gives the hard message. Above 90% gives the approaching message: with
        ' 100 licensed users, 100 or more is reached, 91 warns, and 90 returns Nothing, because
        ' the check is strictly greater and the division is floating point.
        If actualWebUsers >= nMaxWebUsers Then
            bi.Portal.Trace.Log($"License web users check result. Licensed [{nMaxWebUsers}]. Actual [{actualWebUsers}]", Me)
            Return bi.GetCaptionByKey("ReachedMaximumNumberOfWebUsers")
        End If
        If nMaxWebUsers > 0 AndAlso actualWebUsers / nMaxWebUsers > 0.9 Then
            bi.Portal.Trace.Log($"License web users check result. Licensed [{nMaxWebUsers}]. Actual [{actualWebUsers}]", Me)
            Return String.Format(bi.GetCaptionByKey("LicenseNumberOfWebUsersApproachingLimit"), nMaxWebUsers, actualWebUsers)
        End If
        Return Nothing
    End Function

    Public Function GetLicenseCampaignTargetThresholdWarning(ByVal bi As BusinessItem) As String
        ' Works the same way as the web user check. A count of 0 or Integer.MaxValue means no
        ' warning.
        Dim nMaxCampaignTargets As Integer = GetMaxModuleCalsByModule(LicenseModuleNumbers.NumberOfCampaignTargets)
        If nMaxCampaignTargets = 0 OrElse nMaxCampaignTargets = Integer.MaxValue Then
            Return Nothing
        End If
        Dim sql As String
        ' Only active targets with subscription status 0 or 3 count against the license.
        sql = "SELECT COUNT(1) FROM terpCampaignTargets
WHERE CampaignTarget_Active = 1
AND CampaignTarget_SubscriptionStatus IN (0, 3)"
        Dim actualCampaigns As Integer = CInt(bi.Portal.GetSQLValue(sql))
        ' With 200 licensed targets, 200 or more is reached, 181 warns, and 180 returns Nothing.
        If actualCampaigns >= nMaxCampaignTargets Then
            bi.Portal.Trace.Log($"License campaign check result. Licensed [{nMaxCampaignTargets}]. Actual [{actualCampaigns}]", Me)
            Return bi.GetCaptionByKey("ReachedMaximumNumberOfCampaignTargets")
        End If
        If nMaxCampaignTargets > 0 AndAlso actualCampaigns / nMaxCampaignTargets > 0.9 Then
            bi.Portal.Trace.Log($"License campaign check result. Licensed [{nMaxCampaignTargets}]. Actual [{actualCampaigns}]", Me)
            Return String.Format(bi.GetCaptionByKey("LicenseNumberOfCampaignTargetsApproachingLimit"), nMaxCampaignTargets, actualCampaigns)
        End If
        Return Nothing
    End Function

#End Region

End Class
