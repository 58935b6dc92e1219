Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>
''' The client's module leases, with the server's answers as its licence messages carry them
''' (status byte 0, four header bytes, then the Int32 status the server writes).
''' </summary>
Public Class ClientLicenseCheckerTests
    Implements IDisposable

    Private Const InvoiceObject As Long = 4711
    Private Const InvoiceModule As Integer = 12

    ''' <summary>
    ''' The portal creates this connection from its type (set in m_ConnectionType in New) and
    ''' answers each request from the shared Statuses queue.
    ''' </summary>
    Public Class ServerAnswer
        Implements OblaTec.BW2Browser.Transport.Connection

        ''' <summary>
        ''' The queue is Shared because the test never holds the connection instance. Tests enqueue
        ''' the statuses the next request answers with, and New clears any left over.
        ''' </summary>
        Public Shared Statuses As New Queue(Of LicenseLeaseStatus)
        Public Event SendProgress(sent As Integer, total As Integer) Implements OblaTec.BW2Browser.Transport.Connection.SendProgress
        Public Event ReceiveProgress(received As Integer, total As Integer) Implements OblaTec.BW2Browser.Transport.Connection.ReceiveProgress
        Public Event Closed() Implements OblaTec.BW2Browser.Transport.Connection.Closed
        Public Property Timeout As Integer Implements OblaTec.BW2Browser.Transport.Connection.Timeout

        Public Sub Init(portal As Portal) Implements OblaTec.BW2Browser.Transport.Connection.Init
        End Sub

        ''' <summary>
        ''' An answer is a status byte 0, an Int32 0 for the four header bytes, then one Int32 per
        ''' queued status. A request whose byte 22 is 2 is a release and gets the count first. Each
        ''' request drains the whole queue.
        ''' </summary>
        Public Function SendRequest(b() As Byte) As Byte() Implements OblaTec.BW2Browser.Transport.Connection.SendRequest
            Using ms As New MemoryStream()
                Using bw As New BinaryWriter(ms)
                    bw.Write(CByte(0))
                    bw.Write(0)
                    If b(22) = 2 Then bw.Write(Statuses.Count) ' a release answers a count, then the statuses
                    While Statuses.Count > 0
                        bw.Write(CInt(Statuses.Dequeue()))
                    End While
                End Using
                Return ms.ToArray()
            End Using
        End Function

        Public Function SendRequestAsync(b() As Byte, cancelToken As CancellationToken) As Task(Of Byte()) Implements OblaTec.BW2Browser.Transport.Connection.SendRequestAsync
            ' The async path wraps the synchronous answer in a completed task, so both kinds of
            ' caller read the same bytes.
            Return Task.FromResult(SendRequest(b))
        End Function

        Public ReadOnly Property MustEncrypt As Boolean Implements OblaTec.BW2Browser.Transport.Connection.MustEncrypt
            Get
                Return False
            End Get
        End Property

        Public Sub Close() Implements OblaTec.BW2Browser.Transport.Connection.Close
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ' The application the other tests of the run made (LoggedInPortal), current again after each test.
    Private ReadOnly m_Previous As Application = Application.CurrentInstance

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test. It makes
    ''' Application, Portal and User without running their constructors and then wires their private
    ''' fields. It also sets the licence mapping object 4711 to module 12.
    ''' </summary>
    Public Sub New()
        Dim app = CType(FormatterServices.GetUninitializedObject(GetType(Application)), Application)
        Dim portal = CType(FormatterServices.GetUninitializedObject(GetType(Portal)), Portal)
        Dim user = FormatterServices.GetUninitializedObject(GetType(Infos.User))
        ' ms_Instance is static, so the target is Nothing.
        SetField(GetType(Application), Nothing, "ms_Instance", app)
        SetField(GetType(Application), app, "m_portal", portal)
        ' m_App is a property, not a field, so SetField cannot reach it.
        GetType(Portal).GetProperty("m_App", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(portal, app)
        SetField(GetType(Portal), portal, "m_User", user)
        SetField(GetType(Portal), portal, "m_SessionGuid", Guid.NewGuid().ToString())
        SetField(GetType(Portal), portal, "m_ConnectionType", GetType(ServerAnswer))

        Dim lic As New LicenseInfo()
        lic.ObjectToModuleMapping.Add(InvoiceObject, InvoiceModule)
        Using ms As New MemoryStream()
            Dim bw As New BinaryWriter(ms)
            ' The mapping is written in LicenseInfo's own serialized form and rewound to position
            ' 0, so Initialize reads it from the start.
            lic.Serialize(bw, LicenseInfo.SerializationTag.ObjectMapping)
            ms.Position = 0
            ClientLicenseChecker.Initialize(New BinaryReader(ms))
        End Using
        ServerAnswer.Statuses.Clear()
    End Sub

    ''' <summary>
    ''' The binding flags cover public, non-public, instance and static members, so one helper sets
    ''' both ms_Instance and the instance fields.
    ''' </summary>
    Private Shared Sub SetField(t As Type, target As Object, name As String, value As Object)
        t.GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).SetValue(target, value)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dropping the checker instance and restoring the earlier Application lets later tests see
        ' LoggedInPortal's state again.
        ClientLicenseChecker.DisposeInstance()
        SetField(GetType(Application), Nothing, "ms_Instance", m_Previous)
    End Sub

    <Fact>
    Public Sub ALeaseIsTakenOnlyWhenTheServerGrantsIt()
        ' A denial must name module 12, the module that object 4711 maps to.
        ServerAnswer.Statuses.Enqueue(LicenseLeaseStatus.Denied)
        Dim ex = Assert.Throws(Of LicenseException)(Sub() ClientLicenseChecker.Instance.LeaseObject(InvoiceObject))
        Assert.Equal(InvoiceModule, ex.ModuleId)

        ' Unknown is refused like a denial.
        ServerAnswer.Statuses.Enqueue(LicenseLeaseStatus.Unknown)
        Assert.Throws(Of LicenseException)(Sub() ClientLicenseChecker.Instance.LeaseObject(InvoiceObject))

        ServerAnswer.Statuses.Enqueue(LicenseLeaseStatus.Granted)
        ClientLicenseChecker.Instance.LeaseObject(InvoiceObject)
        ' The module is held now: a second object of it asks the server nothing.
        ClientLicenseChecker.Instance.LeaseObject(InvoiceObject)
    End Sub

    <Fact>
    Public Sub AReleaseTheServerNoLongerHoldsDropsTheLease()
        ' AlreadyLeased counts as holding the lease, so LeaseObject does not throw.
        ServerAnswer.Statuses.Enqueue(LicenseLeaseStatus.AlreadyLeased)
        ClientLicenseChecker.Instance.LeaseObject(InvoiceObject)
        ClientLicenseChecker.Instance.ReleaseObject(InvoiceObject)
        Thread.Sleep(20)

        ServerAnswer.Statuses.Enqueue(LicenseLeaseStatus.Unknown)
        ' Unknown during a release throws, and the lease stays to be released again.
        Assert.Throws(Of LicenseException)(Sub() ClientLicenseChecker.Instance.ReleaseModules(True, True))

        ServerAnswer.Statuses.Enqueue(LicenseLeaseStatus.AlreadyReleased)
        ' AlreadyReleased is accepted and drops the lease.
        ClientLicenseChecker.Instance.ReleaseModules(True, True)
        ' Nothing is left to release: the server is not asked again.
        ClientLicenseChecker.Instance.ReleaseModules(True, True)
    End Sub

End Class
