Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace BW2WebDBAccess
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="BW2DBAccessSoap", [Namespace]:="http://tempuri.org/")>  _
    Partial Public Class BW2DBAccess
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of the four OperationCompleted fields caches the callback handed to InvokeAsync for
        ''' one web method. It stays Nothing until that method's three-argument Async overload first
        ''' runs, and the same delegate is then reused for every later call.
        ''' </summary>
        Private ExecuteSQLOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteSQLsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetTableOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetTableTestOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Records whether UseDefaultCredentials was assigned through the shadowed property. While
        ''' it is False, the Url setter may switch default credentials off when the address moves
        ''' from a localhost URL to one that is not local.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The settings URL is assigned through the shadowed Url setter below. Default credentials
        ''' are switched on only for a localhost URL on port 1024 or higher. The flag stays False in
        ''' that case, so a later Url change may switch them off again.
        ''' </summary>
        Public Sub New()
            ' The base constructor has to run first because the Url assignment below goes through
            ' the shadowed setter, which reads MyBase.Url.
            MyBase.New
            ' The address comes from the application settings. For example, a setting with host
            ' localhost and port 8080 takes the first branch below, while any other host takes the
            ' Else branch.
            Me.Url = Global.OblaTec.PelriVex.My.MySettings.Default.PelriVex_BW2WebDBAccess_BW2DBAccess
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowed setter, which sets the flag to True. The next
                ' line puts it back to False so the setting counts as automatic and the Url setter
                ' can still undo it.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For any other URL the credentials are treated as chosen by the caller, so the
                ' Url setter will never reset them.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that moving away from a local service can undo the credentials
        ''' the constructor turned on.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' This must test the old address in MyBase.Url before the assignment below
                ' replaces it. All three conditions must hold: the old URL was local, the caller
                ' never set credentials, and the new URL is not local.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so useDefaultCredentialsSetExplicitly
                    ' stays False.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment, even False, counts as explicit. From then on the Url setter leaves
        ''' credentials alone.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' The constructor clears this flag right after its own assignment, so only
                ' assignments made after construction leave it True.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Each Completed event is raised by the matching On...OperationCompleted method, and only
        ''' if a handler is attached when the call finishes.
        ''' </summary>
        Public Event ExecuteSQLCompleted As ExecuteSQLCompletedEventHandler
        
        Public Event ExecuteSQLsCompleted As ExecuteSQLsCompletedEventHandler
        
        Public Event GetTableCompleted As GetTableCompletedEventHandler
        
        Public Event GetTableTestCompleted As GetTableTestCompletedEventHandler
        
        ''' <summary>
        ''' The string passed to Invoke must equal this method's own name, because the base class
        ''' finds the SOAP attributes and parameter list by that name. The items in the object array
        ''' are matched to the parameters by position.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ExecuteSQL", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub ExecuteSQL(ByVal portalGuid As String, ByVal sql As String)
            ' This blocks until the response arrives. A SOAP fault from the service is thrown here
            ' as a SoapException, and no return value is read because the operation returns
            ' nothing.
            Me.Invoke("ExecuteSQL", New Object() {portalGuid, sql})
        End Sub
        
        ''' <summary>
        ''' The IAsyncResult returned here must later be passed to EndExecuteSQL, which completes
        ''' the call and throws any error it produced.
        ''' </summary>
        Public Function BeginExecuteSQL(ByVal portalGuid As String, ByVal sql As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteSQL", New Object() {portalGuid, sql}, callback, asyncState)
        End Function
        
        Public Sub EndExecuteSQL(ByVal asyncResult As System.IAsyncResult)
            ' The response carries no value, so the results are discarded. The call is still
            ' needed to finish the request and surface errors.
            Me.EndInvoke(asyncResult)
        End Sub
        
        ''' <summary>
        ''' This passes Nothing as userState, so the completed event reports Nothing in UserState.
        ''' </summary>
        Public Overloads Sub ExecuteSQLAsync(ByVal portalGuid As String, ByVal sql As String)
            Me.ExecuteSQLAsync(portalGuid, sql, Nothing)
        End Sub
        
        Public Overloads Sub ExecuteSQLAsync(ByVal portalGuid As String, ByVal sql As String, ByVal userState As Object)
            ' The completion delegate is created once on first use and reused for every later
            ' asynchronous call.
            If (Me.ExecuteSQLOperationCompleted Is Nothing) Then
                Me.ExecuteSQLOperationCompleted = AddressOf Me.OnExecuteSQLOperationCompleted
            End If
            ' The userState value identifies this call to CancelAsync and comes back in the
            ' completed event's arguments.
            Me.InvokeAsync("ExecuteSQL", New Object() {portalGuid, sql}, Me.ExecuteSQLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' arg is the InvokeCompletedEventArgs that the base class builds when the request
        ''' finishes, and the cast below relies on that.
        ''' </summary>
        Private Sub OnExecuteSQLOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the result and any error of the asynchronous call are
            ' dropped without notice.
            If (Not (Me.ExecuteSQLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Only the error, the cancel flag and the user state are forwarded. ExecuteSQL has
                ' no result, so the plain AsyncCompletedEventArgs is enough.
                RaiseEvent ExecuteSQLCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ExecuteSQLs", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub ExecuteSQLs(ByVal portalGuid As String, ByVal SQLs() As String)
            ' SQLs is placed in the parameter array as one element, not spread out, so the service
            ' receives two parameters: portalGuid and the whole array of statements in a single
            ' request.
            Me.Invoke("ExecuteSQLs", New Object() {portalGuid, SQLs})
        End Sub
        
        ''' <summary>
        ''' This works like BeginExecuteSQL. Finish the call with EndExecuteSQLs using the returned
        ''' IAsyncResult.
        ''' </summary>
        Public Function BeginExecuteSQLs(ByVal portalGuid As String, ByVal SQLs() As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteSQLs", New Object() {portalGuid, SQLs}, callback, asyncState)
        End Function
        
        Public Sub EndExecuteSQLs(ByVal asyncResult As System.IAsyncResult)
            Me.EndInvoke(asyncResult)
        End Sub
        
        Public Overloads Sub ExecuteSQLsAsync(ByVal portalGuid As String, ByVal SQLs() As String)
            Me.ExecuteSQLsAsync(portalGuid, SQLs, Nothing)
        End Sub
        
        ''' <summary>
        ''' This follows the same pattern as ExecuteSQLAsync: the completion delegate is created
        ''' once, and userState identifies the call for cancellation and in the event.
        ''' </summary>
        Public Overloads Sub ExecuteSQLsAsync(ByVal portalGuid As String, ByVal SQLs() As String, ByVal userState As Object)
            If (Me.ExecuteSQLsOperationCompleted Is Nothing) Then
                Me.ExecuteSQLsOperationCompleted = AddressOf Me.OnExecuteSQLsOperationCompleted
            End If
            Me.InvokeAsync("ExecuteSQLs", New Object() {portalGuid, SQLs}, Me.ExecuteSQLsOperationCompleted, userState)
        End Sub
        
        Private Sub OnExecuteSQLsOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteSQLsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' ExecuteSQLs returns nothing, so only the outcome is passed on. If no handler is
                ' attached, that outcome is not reported.
                RaiseEvent ExecuteSQLsCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The base64Binary marking on the return value makes the byte array travel as base64 text,
        ''' and it is decoded back into bytes on arrival.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetTable", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTable(ByVal portalGuid As String, ByVal sql As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Invoke returns the response parts in order; element 0 is the method's return value,
            ' sent as base64 binary.
            Dim results() As Object = Me.Invoke("GetTable", New Object() {portalGuid, sql})
            ' If results(0) is Nothing, CType returns Nothing rather than throwing, so callers
            ' should expect a Nothing result.
            Return CType(results(0),Byte())
        End Function
        
        Public Function BeginGetTable(ByVal portalGuid As String, ByVal sql As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetTable", New Object() {portalGuid, sql}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' EndInvoke throws any error from the call before the cast below runs, so a failed call
        ''' never reaches the indexing of results.
        ''' </summary>
        Public Function EndGetTable(ByVal asyncResult As System.IAsyncResult) As Byte()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Byte())
        End Function
        
        Public Overloads Sub GetTableAsync(ByVal portalGuid As String, ByVal sql As String)
            Me.GetTableAsync(portalGuid, sql, Nothing)
        End Sub
        
        ''' <summary>
        ''' The delegate is created once on first use, as in the other Async overloads. The result
        ''' is then delivered through GetTableCompletedEventArgs.Result.
        ''' </summary>
        Public Overloads Sub GetTableAsync(ByVal portalGuid As String, ByVal sql As String, ByVal userState As Object)
            If (Me.GetTableOperationCompleted Is Nothing) Then
                Me.GetTableOperationCompleted = AddressOf Me.OnGetTableOperationCompleted
            End If
            Me.InvokeAsync("GetTable", New Object() {portalGuid, sql}, Me.GetTableOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetTableOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetTableCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw results array is passed on unread. A failed or cancelled call still
                ' raises the event, and Result throws when read.
                RaiseEvent GetTableCompleted(Me, New GetTableCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This sends the same request shape as GetTable, but the single return part is read as
        ''' plain text instead of base64 bytes.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetTableTest", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTableTest(ByVal portalGuid As String, ByVal sql As String) As String
            Dim results() As Object = Me.Invoke("GetTableTest", New Object() {portalGuid, sql})
            ' As in GetTable, a Nothing in results(0) casts to Nothing instead of raising an
            ' error.
            Return CType(results(0),String)
        End Function
        
        Public Function BeginGetTableTest(ByVal portalGuid As String, ByVal sql As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetTableTest", New Object() {portalGuid, sql}, callback, asyncState)
        End Function
        
        Public Function EndGetTableTest(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetTableTestAsync(ByVal portalGuid As String, ByVal sql As String)
            Me.GetTableTestAsync(portalGuid, sql, Nothing)
        End Sub
        
        ''' <summary>
        ''' The same once-only delegate setup is used here. Completion goes through
        ''' OnGetTableTestOperationCompleted and GetTableTestCompletedEventArgs.
        ''' </summary>
        Public Overloads Sub GetTableTestAsync(ByVal portalGuid As String, ByVal sql As String, ByVal userState As Object)
            If (Me.GetTableTestOperationCompleted Is Nothing) Then
                Me.GetTableTestOperationCompleted = AddressOf Me.OnGetTableTestOperationCompleted
            End If
            Me.InvokeAsync("GetTableTest", New Object() {portalGuid, sql}, Me.GetTableTestOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetTableTestOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetTableTestCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The results array is handed on unread, as for GetTable. For a failed or
                ' cancelled call, reading Result throws.
                RaiseEvent GetTableTestCompleted(Me, New GetTableTestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels only the pending call that was started with this same userState.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' The matching request is stopped by the base class, and its Completed event is still
            ' raised with Cancelled set to True if a handler is attached.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' A URL counts as local only when its host is localhost, compared ignoring case, and its
        ''' port is 1024 or higher. Both the constructor and the Url setter use this test to decide
        ''' about default credentials.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Returning early here keeps Nothing away from the Uri constructor below, which would
            ' otherwise throw for it.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A string that is not an absolute URI makes this constructor throw
            ' UriFormatException. That exception reaches whoever called the class constructor or
            ' the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Some examples: host localhost with port 8080 gives True; localhost with no port
            ' gives False, because Uri reports the http default of 80, which is below 1024; any
            ' other host name on port 8080 gives False.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' ExecuteSQL and ExecuteSQLs return nothing, so their handlers receive the base
    ''' AsyncCompletedEventArgs with no Result property.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>  _
    Public Delegate Sub ExecuteSQLCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>  _
    Public Delegate Sub ExecuteSQLsCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    ''' <summary>
    ''' The GetTable handler receives the subclass below, whose Result property exposes the returned
    ''' bytes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>  _
    Public Delegate Sub GetTableCompletedEventHandler(ByVal sender As Object, ByVal e As GetTableCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetTableCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the response parts exactly as Invoke produced them; only element 0 is read.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' This constructor is Friend, so only code in this assembly, such as
        ''' OnGetTableOperationCompleted, can create instances with a results array.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Byte()
            Get
                ' Throws the call's error, or a cancellation exception, before any attempt to read
                ' results.
                Me.RaiseExceptionIfNecessary
                ' Element 0 is the byte array from the response, the same part that the
                ' synchronous GetTable returns.
                Return CType(Me.results(0),Byte())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' The GetTableTest handler receives GetTableTestCompletedEventArgs, which reads the same
    ''' results layout as a String.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>  _
    Public Delegate Sub GetTableTestCompletedEventHandler(ByVal sender As Object, ByVal e As GetTableTestCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetTableTestCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This field plays the same role as in GetTableCompletedEventArgs: it holds the response
        ''' parts as delivered, and only element 0 is read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws the call's error, or a cancellation exception, before any attempt to read
                ' results.
                Me.RaiseExceptionIfNecessary
                ' As in GetTableTest, a Nothing in element 0 casts to Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
