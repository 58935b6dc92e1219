Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Threading
Imports System.Threading.Tasks
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The state a successful login leaves, made by the test: the client's application and portal with
''' a user and a session, the ids of the business objects and the registry values the jobs read, and a
''' database that answers the portal's scripts with the rows a test gives. The login and its licence
''' check are not run (the local portal refuses logins: no licence).
''' </summary>
Friend Module LoggedInPortal

    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static
    Private m_Portal As Portal

    ''' <summary>Rows by statement: the longest text the statement contains picks its rows.</summary>
    Friend ReadOnly Answers As New List(Of KeyValuePair(Of String, Table))
    ''' <summary>Every statement the client sent, in order.</summary>
    Friend ReadOnly Statements As New List(Of String)
    ''' <summary>Every server event the client posted, in order.</summary>
    Friend ReadOnly Events As New List(Of ServerEventInfo)

    ''' <summary>The portal's server event service as it receives the client's events.</summary>
    Private Class PostedEvents
        Implements IServerEventService
        Public Sub PostEvent(context As ServerEventContext, info As ServerEventInfo) Implements IServerEventService.PostEvent
            Events.Add(info)
        End Sub
    End Class

    Friend Function Portal() As Portal
        If m_Portal Is Nothing Then
            Dim root As String = Path.Combine(Path.GetTempPath(), "bs016-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(root)
            Dim xml As String = "<Configuration><Portals><Portal><Guid>{00000000-0000-0000-0000-000000000016}</Guid>" &
                "<DisplayName>Test</DisplayName><ConnectionURL>http://127.0.0.1/</ConnectionURL></Portal></Portals></Configuration>"
            File.WriteAllText(Path.Combine(root, "portals.xml"), xml)
            File.WriteAllText(root & "\portals.xml", xml)
            Dim app As New OblaTec.BW2Browser.Application(root, root)
            Dim portals As Object = GetType(OblaTec.BW2Browser.Application).GetField("m_Portals", Flags).GetValue(app)
            Dim info As Object = portals.GetType().GetProperties(Flags).First(Function(x) x.Name = "Item" AndAlso x.GetIndexParameters()(0).ParameterType Is GetType(String)).GetValue(portals, {"{00000000-0000-0000-0000-000000000016}"})
            Dim p As Portal = CType(GetType(Portal).GetConstructors(Flags).Single(Function(c) c.GetParameters().Length = 3).Invoke({app, info, ""}), Portal)
            SetField(p.User, "m_Name", "test")
            SetField(p.User, "m_ID", 1L)
            SetField(p, "m_SessionGuid", Guid.NewGuid().ToString())
            SetField(p, "m_ConnectionType", GetType(Database))
            SetField(app, "m_portal", p)
            Nortavex.ContainerFactory.RegisterInstance(Of Portal)(Function(x) p)
            ' As the client's start registers its server event service (part 011's Startup).
            Nortavex.ContainerFactory.Register(Of PostedEvents, IServerEventService)()
            ' As the client's start registers it (part 011's Startup).
            Nortavex.ContainerFactory.Register(Of Nortavex.BW2Client.Extensions.Services.BusinessItemTextService, IBusinessItemTextService)()
            ' As 017's Startup registers it (an item's menus take their captions from it).
            Nortavex.ContainerFactory.RegisterInstance(Of Nortavex.ITranslationService)(Function(x) New TranslationService(p))
            m_Portal = p
        End If
        Return m_Portal
    End Function

    Private m_PartsStarted As Boolean

    ''' <summary>
    ''' Runs the IStartup classes of parts 028 and 006 once, as the client does when it loads their
    ''' assemblies (both name theirs Nortavex.Business.Startup).
    ''' </summary>
    Friend Sub StartParts()
        If m_PartsStarted Then Return
        m_PartsStarted = True
        For Each part In {GetType(Nortavex.Business.CurrencyCalculator), GetType(Nortavex.Business.Taxes.TaxCalculator)}
            Dim startup = CType(Activator.CreateInstance(part.Assembly.GetType("Nortavex.Business.Startup")), Nortavex.IStartup)
            startup.Init()
            startup.Dispose()
        Next
    End Sub

    ''' <summary>The portal with no rows given and no statements recorded yet.</summary>
    Friend Function Begin() As Portal
        Answers.Clear()
        Statements.Clear()
        Return Portal()
    End Function

    ''' <summary>The id the portal knows a business object, group or item GUID by.</summary>
    Friend Sub Known(ByVal guid As String, ByVal id As Long)
        CType(GetType(Portal).GetField("m_GUID2IDCache", Flags).GetValue(Portal()), Hashtable)(guid) = id
    End Sub

    ''' <summary>A registry value as the portal holds it for the logged-in user.</summary>
    Friend Sub Registry(ByVal guid As String, ByVal value As String)
        CType(GetType(Portal).GetField("m_htRegCache", Flags).GetValue(Portal()), Hashtable)(guid & "." & Portal().User.ID) = value
    End Sub

    ''' <summary>Rows the database gives to a statement holding the text.</summary>
    Friend Sub Rows(ByVal statementPart As String, ByVal columns As String, ParamArray values As Object())
        Dim names As String() = columns.Split(","c).Select(Function(c) c.Trim()).ToArray()
        Dim t As New Table()
        For i As Integer = 0 To names.Length - 1
            t.Columns.Add(names(i), ColumnType(If(values.Length > i, values(i), Nothing)))
        Next
        For r As Integer = 0 To values.Length \ names.Length - 1
            t.Rows.Add(1)
            For i As Integer = 0 To names.Length - 1
                t.SetValue(r, i, values(r * names.Length + i))
            Next
        Next
        Answers.Add(New KeyValuePair(Of String, Table)(statementPart, t))
    End Sub

    Private Function ColumnType(ByVal v As Object) As DataTypeEnum
        If TypeOf v Is Long OrElse TypeOf v Is Integer Then Return DataTypeEnum.tLong
        If TypeOf v Is Decimal Then Return DataTypeEnum.tDecimal
        If TypeOf v Is Boolean Then Return DataTypeEnum.tBoolean
        If TypeOf v Is Date Then Return DataTypeEnum.tDate
        Return DataTypeEnum.tString
    End Function

    ''' <summary>
    ''' A document as the portal opens it: its business object, id and property values.
    ''' </summary>
    Friend Function OpenedItem(ByVal boid As Long, ByVal id As Long, ParamArray values As Object()) As BusinessItem
        Return OpenedItem(GetType(OpenedDocument), boid, id, values)
    End Function

    ''' <summary>An item of the given class as the portal opens it.</summary>
    Friend Function OpenedItem(ByVal itemClass As Type, ByVal boid As Long, ByVal id As Long, ParamArray values As Object()) As BusinessItem
        Dim bi As BusinessItem = CType(FormatterServices.GetUninitializedObject(itemClass), BusinessItem)
        ' What the item's field initializers create (not run for an uninitialized object).
        SetField(bi, "m_InvalidProperties", New Hashtable())
        SetField(bi, "m_InvalidProperyList", New ArrayList())
        Dim boi As Infos.BusinessObjectInfo = CType(FormatterServices.GetUninitializedObject(GetType(Infos.BusinessObjectInfo)), Infos.BusinessObjectInfo)
        SetField(boi, "m_ID", boid)
        SetField(bi, "_m_BusinessObjectInfo", boi)
        Dim solution As Infos.BusinessSolutionInfo = CType(FormatterServices.GetUninitializedObject(GetType(Infos.BusinessSolutionInfo)), Infos.BusinessSolutionInfo)
        SetField(solution, "m_GUID", "")
        SetField(bi, "m_BusinessSolutionInfo", solution)
        SetField(bi, "_m_Portal", m_Portal)
        SetField(bi, "_m_App", m_Portal.Application)
        SetField(bi, "m_ID", id)
        Dim props As BusinessProperties = CType(GetType(BusinessProperties).GetConstructors(Flags).Single(Function(c) c.GetParameters().Length = 2).Invoke({m_Portal, bi}), BusinessProperties)
        ' Through its WithEvents property, so the item handles its properties' changes.
        GetType(BusinessItem).GetProperty("m_Properties", Flags).SetValue(bi, props)
        ' The item's menus, as its creation makes them before OnCreate.
        SetField(bi, "m_Menus", New Tools.Menus(bi, True))
        For i As Integer = 0 To values.Length - 1 Step 2
            Dim v As Object = values(i + 1)
            Dim dt = If(TypeOf v Is Decimal, BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal,
                     If(TypeOf v Is Date, BusinessProperty.BusinessPropertyDataTypeEnum.tDate,
                     If(TypeOf v Is String, BusinessProperty.BusinessPropertyDataTypeEnum.tString, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger)))
            SetField(props.Add(CStr(values(i)), dt), "m_Value", v)
        Next
        Return bi
    End Function

    ''' <summary>
    ''' An item in the portal's item cache, of a business object whose cached properties are the names
    ''' given (the cache loaded at login holds these).
    ''' </summary>
    Friend Sub Cached(ByVal boGuid As String, ByVal boid As Long, ByVal id As Long, ByVal guid As String, ParamArray nameValues As String())
        Dim infos As Object = Portal().ConfigurationInfo.BusinessObjectInfos
        If Not Portal().ConfigurationInfo.BusinessObjectInfos.Exists(boid) Then
            Dim boi = CType(FormatterServices.GetUninitializedObject(GetType(Infos.BusinessObjectInfo)), Infos.BusinessObjectInfo)
            SetField(boi, "m_ID", boid)
            SetField(boi, "m_GUID", boGuid)
            SetField(boi, "m_Infos", infos)
            SetField(boi, "m_CachedSolutionGUIDIndex", -1)
            SetField(boi, "m_Groups", New String() {})
            SetField(boi, "m_CacheDefaultFormatMedium", "[{" & nameValues(0) & "}]")
            SetField(boi, "m_CachedFormatCodes", New Dictionary(Of String, Object())(StringComparer.InvariantCultureIgnoreCase))
            Dim propType As Type = GetType(Infos.BusinessObjectInfo).GetNestedType("CachedPropertyInfo", Flags)
            Dim props As Array = Array.CreateInstance(propType, nameValues.Length \ 2)
            For i As Integer = 0 To props.Length - 1
                props.SetValue(FormatterServices.PopulateObjectMembers(Activator.CreateInstance(propType), {propType.GetField("Name", Flags)}, {nameValues(i * 2)}), i)
            Next
            SetField(boi, "m_CachedProperties", props)
            Dim items As Array = CType(GetField(infos, "m_Items"), Array)
            Dim grown As Array = Array.CreateInstance(items.GetType().GetElementType(), items.Length + 1)
            Array.Copy(items, grown, items.Length)
            grown.SetValue(boi, items.Length)
            SetField(infos, "m_Items", grown)
            CType(GetField(infos, "m_IDs"), Hashtable)(boid) = items.Length
            CType(GetField(infos, "m_GUIDs"), Hashtable)(boGuid) = items.Length
        End If
        Dim cache As Cache = Portal().Cache
        Dim itemType As Type = GetType(Cache).GetNestedType("CacheItem", Flags)
        ' A boxed structure is copied when passed on, so its fields are filled in one call.
        Dim ci As Object = FormatterServices.PopulateObjectMembers(Activator.CreateInstance(itemType),
            {"ID", "BOID", "GUID", "Values"}.Select(Function(n) CType(itemType.GetField(n), MemberInfo)).ToArray(),
            {id, boid, guid, Enumerable.Range(0, nameValues.Length \ 2).Select(Function(i) nameValues(i * 2 + 1)).ToArray()})
        CType(GetField(cache, "m_IDs"), Hashtable)(id) = ci
        CType(GetField(cache, "m_GUIDs"), Hashtable)(guid) = id
    End Sub

    Private Function GetField(ByVal target As Object, ByVal name As String) As Object
        Dim t As Type = target.GetType()
        Do Until t Is Nothing OrElse t.GetField(name, Flags Or BindingFlags.DeclaredOnly) IsNot Nothing
            t = t.BaseType
        Loop
        Return t.GetField(name, Flags Or BindingFlags.DeclaredOnly).GetValue(target)
    End Function

    Private Class OpenedDocument
        Inherits BusinessItem
    End Class

    Private Sub SetField(ByVal target As Object, ByVal name As String, ByVal value As Object)
        Dim t As Type = target.GetType()
        Do Until t Is Nothing OrElse t.GetField(name, Flags Or BindingFlags.DeclaredOnly) IsNot Nothing
            t = t.BaseType
        Loop
        t.GetField(name, Flags Or BindingFlags.DeclaredOnly).SetValue(target, value)
    End Sub

    ''' <summary>
    ''' The portal's database as the client reaches it: each script's selects are answered with the
    ''' rows given for them (none when no answer matches); every statement is recorded.
    ''' </summary>
    Public Class Database
        Implements Transport.Connection

        Public Event SendProgress(sent As Integer, total As Integer) Implements Transport.Connection.SendProgress
        Public Event ReceiveProgress(received As Integer, total As Integer) Implements Transport.Connection.ReceiveProgress
        Public Event Closed() Implements Transport.Connection.Closed
        Public Property Timeout As Integer Implements Transport.Connection.Timeout

        Public Sub Init(portal As Portal) Implements Transport.Connection.Init
        End Sub

        Public Function SendRequest(b() As Byte) As Byte() Implements Transport.Connection.SendRequest
            ' Frame: flags, session GUID, body length, body (message id, script).
            Dim br As New BinaryReader(New MemoryStream(b, 21, b.Length - 21))
            Dim messageId As Byte = br.ReadByte()
            br.ReadString()
            Dim count As Integer = br.ReadInt32()
            Dim selects As New List(Of KeyValuePair(Of String, String))
            For i As Integer = 1 To count
                Dim kind As String = br.ReadString()
                If kind = "PROC" Then Throw New NotSupportedException("PROC")
                Dim command As String = br.ReadString(), arg1 As String = br.ReadString(), arg2 As String = br.ReadString()
                If kind = "XSTR" Then SkipArgs(br)
                Statements.Add(command & " " & arg1 & " " & arg2)
                If command = "SELECT" OrElse command = "FIRSTOF" OrElse command = "SELECTIGN" Then selects.Add(New KeyValuePair(Of String, String)(arg1, arg2))
            Next
            Dim body As New MemoryStream()
            Dim bw As New BinaryWriter(body)
            For Each s In selects
                Dim answer = Answers.Where(Function(a) s.Value.Contains(a.Key)).OrderByDescending(Function(a) a.Key.Length).FirstOrDefault()
                bw.Write(CByte(1))
                If answer.Value Is Nothing Then Call New Table().WriteToBinaryWriter(bw) Else answer.Value.WriteToBinaryWriter(bw)
                bw.Write(s.Key)
            Next
            bw.Write(CByte(0))
            bw.Flush()
            Dim payload As Byte() = body.ToArray()
            If messageId = CByte(OblaTec.BW2Global.Transport.MessageID.DBScriptMessageCompressResponseID) Then
                Dim gz As New MemoryStream()
                Using z As New IO.Compression.GZipStream(gz, IO.Compression.CompressionMode.Compress, True)
                    z.Write(payload, 0, payload.Length)
                End Using
                payload = gz.ToArray()
            End If
            Dim reply(payload.Length + 4) As Byte
            Array.Copy(payload, 0, reply, 5, payload.Length)
            Return reply
        End Function

        Private Shared Sub SkipArgs(ByVal br As BinaryReader)
            For i As Integer = 1 To br.ReadInt16()
                Select Case br.ReadByte()
                    Case 1 : br.ReadString()
                    Case 2 : br.ReadBytes(br.ReadInt32())
                    Case 3 : br.ReadInt64()
                    Case 4 : br.ReadBytes(16)
                    Case 5 : br.ReadDouble()
                    Case 6 : br.ReadDecimal()
                    Case 7 : br.ReadSingle()
                End Select
            Next
        End Sub

        Public Function SendRequestAsync(b() As Byte, cancelToken As CancellationToken) As Task(Of Byte()) Implements Transport.Connection.SendRequestAsync
            Return Task.FromResult(SendRequest(b))
        End Function

        Public ReadOnly Property MustEncrypt As Boolean Implements Transport.Connection.MustEncrypt
            Get
                Return False
            End Get
        End Property

        Public Sub Close() Implements Transport.Connection.Close
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Module
