Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Reflection
Imports OblaTec.BW2Global

Public Class ServerRPC


    ''' <summary>
    ''' Describes one remote call, made of a class name, a method name, an optional object ID and
    ''' parameters, and runs it on a server plug-in by reflection. Deserialize or Configure fill in
    ''' the request, Invoke runs it, and Serialize writes back only the return value.
    ''' </summary>
    Public Class MethodCall
        Private m_classname As String
        Private m_methodname As String
        Private m_objectID As String
        Private m_params() As Object = Nothing
        Private m_returnValue As Object = Nothing
        Private m_done As Boolean = False

        Public ReadOnly Property Classname() As String
            Get
                Return m_classname
            End Get
        End Property

        Public ReadOnly Property Methodname() As String
            Get
                Return m_methodname
            End Get
        End Property

        Public ReadOnly Property ObjectID() As String
            Get
                Return m_objectID
            End Get
        End Property

        Public ReadOnly Property Parameters() As Object()
            Get
                Return m_params
            End Get
        End Property

        Public ReadOnly Property Done() As Boolean
            Get
                Return m_done
            End Get
        End Property

        Public Property ReturnValue() As Object
            Get
                Return m_returnValue
            End Get
            Set(value As Object)
                If Not m_done Then _
                    Throw New BW2Exception("Can't set return value after returning in " & m_classname & "." & m_methodname)

                m_returnValue = value
            End Set
        End Property

        ''' <summary>
        ''' Writes a flag byte of 1 followed by the BinaryFormatter payload, or just 0 when the
        ''' return value is Nothing, so the reader can detect a missing value without deserializing.
        ''' </summary>
        Public Sub Serialize(ByVal ms As Stream)
            Dim bf As New BinaryFormatter

            ' serialize return value
            If m_returnValue IsNot Nothing Then
                ms.WriteByte(1)
                bf.Serialize(ms, m_returnValue)
            Else
                ms.WriteByte(0)
            End If
        End Sub

        ''' <summary>
        ''' Reads the three strings in the order class, method and object ID, then a flag byte where
        ''' 0 means no parameters and any other value comes before a serialized parameter array. The
        ''' writer must use exactly this order.
        ''' </summary>
        Public Sub Deserialize(ByVal ms As Stream)
            Dim bf As New BinaryFormatter

            m_classname = bf.Deserialize(ms)
            m_methodname = bf.Deserialize(ms)
            m_objectID = bf.Deserialize(ms)

            If ms.ReadByte() = 0 Then
                m_params = Nothing
            Else
                m_params = bf.Deserialize(ms)
            End If

            m_done = True
        End Sub

        ''' <summary>
        ''' Nothing strings become empty, so ToString and the object-ID test in Invoke can compare
        ''' against an empty string without null checks.
        ''' </summary>
        Public Sub Configure(ByVal classname As String, ByVal fname As String, ByVal oid As String, ByVal params() As Object)
            m_classname = If(classname Is Nothing, "", classname)
            m_methodname = If(fname Is Nothing, "", fname)
            m_objectID = If(oid Is Nothing, "", oid)
            m_params = params
            m_done = True
        End Sub

        ''' <summary>
        ''' Shared by every call in the process and keyed by object ID. It receives only
        ''' ISingletonServerPlugIn instances, which therefore persist between calls, and Invoke
        ''' locks it while it looks up or creates an instance.
        ''' </summary>
        Private Shared ms_sharedObjects As New Hashtable ' support for ISingletonServerPlugIn

        ''' <summary>
        ''' Formats a value for the log. A 3-by-4 Integer array gives Int32(3, 4), the string a"b
        ''' gives "a""b" and the number 5 gives {Int32} 5. If formatting throws, only the type name
        ''' in braces followed by ... is returned.
        ''' </summary>
        Public Shared Function ObjectToString(ByVal o As Object) As String
            If o Is Nothing Then
                Return "Nothing"
            ElseIf o Is DBNull.Value Then
                Return "NULL"
            Else
                Dim SRet As String = ""
                Try
                    If o.GetType().IsArray Then
                        SRet &= o.GetType.GetElementType.Name
                        SRet &= "("
                        For i As Integer = 0 To CType(o, Array).Rank - 1
                            If i <> 0 Then
                                SRet &= ", "
                            End If
                            SRet &= CType(o, Array).GetLength(i)
                        Next
                        SRet &= ")"
                    ElseIf TypeOf (o) Is String Then
                        SRet &= """" & Replace(o.ToString(), """", """""") & """"
                    Else
                        SRet &= "{" & o.GetType().Name & "} "
                        SRet &= o.ToString()
                    End If
                    ObjectToString = SRet
                Catch
                    Return "{" & o.GetType().Name & "}..."
                End Try
            End If
        End Function

        ''' <summary>
        ''' Joins each parameter's ObjectToString with ", ". It returns an empty string when there
        ''' are no parameters and ... if formatting fails.
        ''' </summary>
        Public Function ParamString() As String
            If m_params Is Nothing Then
                Return ""
            Else
                Try
                    Dim SRet As String = ""
                    For i As Integer = 0 To m_params.GetUpperBound(0)
                        If i > 0 Then
                            SRet &= ", "
                        End If
                        SRet &= ObjectToString(m_params(i))
                    Next
                    Return SRet
                Catch
                    Return "..."
                End Try
            End If
        End Function


        ''' <summary>
        ''' Produces Class.[ID].Method(params) and leaves out the bracketed part when the ID is
        ''' empty. For example, class Calc, method Add and parameters 1 and 2 give Calc.Add({Int32}
        ''' 1, {Int32} 2).
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim SRet As String
            SRet = Classname
            If ObjectID <> "" Then
                SRet &= ".[" & ObjectID & "]"
            End If
            SRet &= "." & Methodname & "(" & ParamString() & ")"
            ToString = SRet
        End Function

        Public Function Invoke(ByVal rpcRequest As RPCRequest) As Object
            Dim SMeText As String = ToString()

            BW2Global.Application.log("(" & rpcRequest.RequestID & ") Invoking " & SMeText)
            Try
                ' When Type.GetType cannot resolve the name, the class name is lowercased with the
                ' invariant culture and looked up among the application's known types.
                Dim T As Type = Type.GetType(m_classname)
                If T Is Nothing Then
                    T = rpcRequest.m_app.m_KnownTypes(m_classname.ToLower(System.Globalization.CultureInfo.InvariantCulture))
                End If
                ' Only IServerPlugIn types may be invoked, so any other class a request names is
                ' logged and rejected.
                If T Is Nothing OrElse Not GetType(IServerPlugIn).IsAssignableFrom(T) Then
                    BW2Global.Application.logError("(" & rpcRequest.RequestID & ") Unknown class " & m_classname)
                    Throw New BW2Exception("Unknown class " & m_classname)
                End If
                Dim PI As Object = Nothing
                Dim fFlags As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.InvokeMethod
                SyncLock ms_sharedObjects
                    ' is this object a shared object ?
                    If m_objectID <> "" Then
                        ' yes : return an instance of T
                        PI = ms_sharedObjects(m_objectID)
                    End If

                    ' Lookup and creation happen under the same lock, so two concurrent calls with
                    ' the same ID cannot each create their own singleton.
                    If PI Is Nothing Then
                        ' create a new instance of T
                        PI = Activator.CreateInstance(T)

                        ' is the plug-in object a shared plug-in ?
                        If TypeOf (PI) Is ISingletonServerPlugIn Then
                            ms_sharedObjects(m_objectID) = PI
                        End If
                    End If

                    ' An empty argument array lets InvokeMember match a parameterless method.
                    If m_params Is Nothing Then m_params = New Object() {}
                End SyncLock

                Try
                    ' Locking on the instance serializes calls to the same singleton, since
                    ' Initialize replaces its current request on every call.
                    SyncLock PI
                        If PI IsNot Nothing AndAlso TypeOf (PI) Is IServerPlugIn Then
                            CType(PI, IServerPlugIn).Initialize(rpcRequest)
                        End If

                        If PI IsNot Nothing Then
                            fFlags = fFlags Or BindingFlags.Public Or BindingFlags.Instance
                        Else
                            fFlags = fFlags Or BindingFlags.Static
                        End If
                        ' IgnoreCase makes the method name case-insensitive. The result is kept in
                        ' m_returnValue, which is what Serialize writes.
                        m_returnValue = T.InvokeMember(m_methodname, fFlags, Nothing, PI, m_params)
                    End SyncLock
                Finally
                    ' Per-call instances are disposed even when the call fails, while singletons
                    ' stay alive in the shared table.
                    If Not TypeOf (PI) Is ISingletonServerPlugIn AndAlso TypeOf (PI) Is IDisposable Then
                        CType(PI, IDisposable).Dispose()
                    End If
                End Try
                BW2Global.Application.log("(" & rpcRequest.RequestID & ") Invoke results " & ObjectToString(m_returnValue) & " in " & SMeText)
                Return m_returnValue
            Catch SE As System.Reflection.TargetInvocationException When TypeOf (SE.InnerException) Is IOHandler.RedirectException
                ' Reflection wraps the redirect, and rethrowing the inner exception lets the
                ' caller catch the redirect type itself.
                BW2Global.Application.log("(" & rpcRequest.RequestID & ") Redirected to " & CType(SE.InnerException, IOHandler.RedirectException).RedirectTo)
                Throw SE.InnerException
            Catch SE As Exception
                Dim SEX As Exception
                SEX = SE
                Try
                    ' Only the log shows the inner exception of a reflection wrapper; the
                    ' exception rethrown below is the original one.
                    If TypeOf (SEX) Is TargetInvocationException Then SEX = SE.InnerException
                    ' Logging is guarded so a failure while logging cannot replace the exception
                    ' being rethrown.
                    BW2Global.Application.logError("(" & rpcRequest.RequestID & ") Invoke failed: " & SEX.Message & " in " & SMeText & vbNewLine & SEX.StackTrace)
                Catch
                End Try
                Throw SE
            End Try
        End Function

    End Class

End Class


''' <summary>
''' Base ServerPlugIn class
''' </summary>
Public Class ServerPlugInBase
    Implements IServerPlugIn
    ''' <summary>
    ''' Request of the call in progress, replaced on every Initialize.
    ''' </summary>
    Private m_RPCRequest As RPCRequest
    ''' <summary>
    ''' Makes OnCreate run once per instance. For a singleton that means only its first call, and
    ''' for other plug-ins every call, since each call gets a new instance.
    ''' </summary>
    Private m_firstTime As Boolean = True

    ''' <summary>
    ''' current RPCRequest object
    ''' </summary>
    Protected ReadOnly Property RPCRequest() As RPCRequest
        Get
            Return m_RPCRequest
        End Get
    End Property

    ''' <summary>
    ''' log a message to the database
    ''' </summary>
    ''' <param name="s">The message to log</param>
    Public Sub Log(ByVal s As String)
        BW2Global.Application.log(s)
    End Sub

    ''' <summary>
    ''' log an error message to the database
    ''' </summary>
    ''' <param name="s">The error message to log</param>
    Public Sub LogError(ByVal s As String)
        BW2Global.Application.logError(s)
    End Sub

    ''' <summary>
    ''' Initializes the object
    ''' </summary>
    ''' <param name="rpcRequest">the current RPCRequest object</param>
    Public Sub Initialize(ByVal rpcRequest As RPCRequest) Implements IServerPlugIn.Initialize
        m_RPCRequest = rpcRequest
        If m_firstTime Then
            ' Each call runs OnCreate on first use, then OnInitialize, then PreProcessRPCRequest,
            ' and all of these finish before the requested method is invoked.
            OnCreate(m_RPCRequest.m_app)
            m_firstTime = False
        End If
        OnInitialize()
        PreProcessRPCRequest(m_RPCRequest.m_app)
    End Sub

    ''' <summary>
    ''' called after the constructor for each call
    ''' </summary>
    Protected Overridable Sub OnInitialize()

    End Sub


    ''' <summary>
    ''' Called on each request, after OnInitialize
    ''' </summary>
    ''' <param name="app">The cyrivo application</param>
    Protected Overridable Sub PreProcessRPCRequest(app As Application)

    End Sub

    ''' <summary>
    ''' Called on the first request on that object
    ''' </summary>
    ''' <param name="app">The cyrivo application</param>
    Protected Overridable Sub OnCreate(app As Application)

    End Sub

End Class

''' <summary>
''' Look for environment strings
''' </summary>
Public Class ServerEnvironment
    Inherits ServerPlugInBase
    Implements ISingletonServerPlugIn

    ''' <summary>
    ''' returns the value of an environment variable
    ''' </summary>
    ''' <param name="s">the name of the environment variable</param>
    ''' <returns>the variable's value</returns>
    Default Public ReadOnly Property Environment(ByVal s As String) As String
        Get
            Try
                ' GetEnvironmentVariable returns Nothing for an unset variable, which makes
                ' ExpandEnvironmentVariables throw, and the catch turns that into an empty string.
                ' Percent-delimited references inside a value are expanded, so a value of %TEMP%\x
                ' becomes the temp path followed by \x.
                Return System.Environment.ExpandEnvironmentVariables(System.Environment.GetEnvironmentVariable(s))
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property
End Class
